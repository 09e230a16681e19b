''' <summary>
''' Extends NumericUpDown so that the Minimum and Maximum values appear as configurable labels
''' instead of numbers, other values appear with an optional unit suffix, and programmatic changes
''' can be told apart from user edits. UpdateEditText formats the text, and ValidateEditText strips
''' the unit and clamps the parsed number. The ValueChanged handler raises ValueChangedByUser unless
''' the ValueChangedByCode flag is set. SetValue and the SetStatus methods set that flag around
''' their assignment and then restore its previous value, so an outer caller's flag is not cleared
''' early.
''' </summary>
Public Class Tk_NUDwithMinMax
    Inherits System.Windows.Forms.NumericUpDown

    Public Sub New()
        MyBase.New
        Me.MaxValueText = "Various"
        Me.MinValueText = "Unset"
        Me.DisplayUnitText = ""
        Me.ValueChangedByCode = False
    End Sub

    ''' <summary>
    ''' Selecting all text on focus or click lets typing replace the whole entry, including a label.
    ''' </summary>
    Private Sub FocusEntered() Handles MyBase.GotFocus, MyBase.Click
        Me.Select(0, Me.Text.Length)
    End Sub
    Private Sub FocusLeft() Handles MyBase.LostFocus
        Me.Select(0, 0)
    End Sub

    Public Property MaxValueText As String
    Public Property MinValueText As String
    Public Overridable Property DisplayUnitText As String

    ''' <summary>
    ''' While True, ValueChanged does not raise ValueChangedByUser; the setter methods manage it.
    ''' </summary>
    Protected Friend ValueChangedByCode As Boolean
    ''' <summary> THIS WORKS ONLY IF  AddHandler MyNumericUpDown.ValueChanged, AddressOf CHANGED
    '''  OTHERWISE IT RAISES ALSO WHEN BEING SET BY CODE</summary>
    Public Event ValueChangedByUser()
    Public Sub OnValueChangedByUser()
        RaiseEvent ValueChangedByUser()
    End Sub


    Protected Overridable Sub IsChangingValue() Handles MyBase.ValueChanged
        If ValueChangedByCode Then Return
        OnValueChangedByUser()
    End Sub


    Protected Overrides Sub ValidateEditText()
        MyBase.ValidateEditText()
        If Me.Text <> MinValueText AndAlso
           Me.Text <> MaxValueText Then
            ' Removes " unit" before converting; e.g. with unit "kg" and Maximum 10, text "12 kg"
            ' becomes 12, which is above the maximum, so Value is set to 10.
            If CDec(Me.Text.Replace((If(DisplayUnitText = "", "", " ") & DisplayUnitText), "")) > Me.Maximum Then
                Me.Value = Maximum
            End If
            If CDec(Me.Text.Replace((If(DisplayUnitText = "", "", " ") & DisplayUnitText), "")) < Me.Minimum Then
                Me.Value = Minimum
            End If
        End If

    End Sub

    Protected Overrides Sub UpdateEditText()
        ChangingText = True
        ' Minimum is checked first, so if Minimum equals Maximum the Minimum label is shown.
        Select Case Value
            Case Minimum
                Me.TextAlign = HorizontalAlignment.Center
                Text = MinValueText
            Case Maximum
                Me.TextAlign = HorizontalAlignment.Center
                Text = MaxValueText
            Case Else
                Me.TextAlign = HorizontalAlignment.Left
                Text = Value.ToString & If(DisplayUnitText = "", "", " ") & DisplayUnitText
        End Select
    End Sub

    Public Sub SetValue(value As Double)
        With Me
            Dim ValueChangedByCode_WasAlreadyTrue As Boolean = .ValueChangedByCode
            .ValueChangedByCode = True
            ' NumericUpDown throws ArgumentOutOfRangeException if the converted value lies outside
            ' Minimum..Maximum.
            .Value = CDec(value)
            .ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
        End With
    End Sub

    Public Sub SetStatus_Unset()
        With Me
            Dim ValueChangedByCode_WasAlreadyTrue As Boolean = .ValueChangedByCode
            .ValueChangedByCode = True
            .Value = Minimum
            .ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
        End With
    End Sub
    Public Sub SetStatus_Various()
        With Me
            Dim ValueChangedByCode_WasAlreadyTrue As Boolean = .ValueChangedByCode
            .ValueChangedByCode = True
            .Value = Maximum
            .ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
        End With
    End Sub

End Class
