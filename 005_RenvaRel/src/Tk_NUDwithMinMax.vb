' Extends NumericUpDown so that Minimum and Maximum act as sentinel states, shown as MinValueText
' and MaxValueText. Other values are shown with an optional unit suffix. Value changes made
' through SetValue or the SetStatus methods set ValueChangedByCode around the assignment, so the
' ValueChanged handler raises ValueChangedByUser only for user edits.
Imports System.Windows.Forms

Public Class Tk_NUDwithMinMax
    Inherits NumericUpDown

    Sub New()
        MyBase.New
    End Sub
    Private Sub FocusEntered() Handles Me.GotFocus, Me.Click
        Me.[Select](0, Text.Length)
    End Sub
    Private Sub FocusLeft() Handles Me.LostFocus
        Me.[Select](0, 0)
    End Sub

    Property MaxValueText As String = "Various"
    Property MinValueText As String = "Unset"
    Overridable Property DisplayUnitText As String = ""

    ''' <summary>
    ''' While True, IsChangingValue skips raising ValueChangedByUser.
    ''' </summary>
    Protected Friend ValueChangedByCode As Boolean = False
    Event ValueChangedByUser()
    Sub OnValueChangedByUser()
        RaiseEvent ValueChangedByUser()
    End Sub
    Protected Overridable Sub IsChangingValue() Handles Me.ValueChanged
        If Not ValueChangedByCode Then RaiseEvent ValueChangedByUser()
    End Sub

    Protected Overrides Sub ValidateEditText()
        MyBase.ValidateEditText()
        ' Sentinel words are skipped because CDec would fail on them.
        If Not Text = MinValueText AndAlso Not Text = MaxValueText Then
            ' Strips the space-plus-unit suffix before converting, then clamps. With unit "°",
            ' "400 °" becomes 400, which is set to Maximum and displayed as MaxValueText.
            If CDec(Text.Replace(If(DisplayUnitText = "", "", " ") & DisplayUnitText, "")) > Maximum Then
                Value = Maximum
            End If
            If CDec(Text.Replace(If(DisplayUnitText = "", "", " ") & DisplayUnitText, "")) < Minimum Then
                Value = Minimum
            End If
        End If
    End Sub

    Protected Overrides Sub UpdateEditText()
        ' Marks this text change as internal to the control.
        ChangingText = True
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

    Sub SetValue(value As Double)
        ' Restores the prior flag afterwards, so a nested code-driven change does not clear it
        ' early.
        Dim ValueChangedByCode_WasAlreadyTrue As Boolean = ValueChangedByCode
        ValueChangedByCode = True
        Me.Value = value
        ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
    End Sub
    Sub SetStatus_Unset()
        Dim ValueChangedByCode_WasAlreadyTrue As Boolean = ValueChangedByCode
        ValueChangedByCode = True
        Me.Value = Me.Minimum
        ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
    End Sub
    Sub SetStatus_Various()
        Dim ValueChangedByCode_WasAlreadyTrue As Boolean = ValueChangedByCode
        ValueChangedByCode = True
        Me.Value = Me.Maximum
        ValueChangedByCode = ValueChangedByCode_WasAlreadyTrue
    End Sub
End Class
