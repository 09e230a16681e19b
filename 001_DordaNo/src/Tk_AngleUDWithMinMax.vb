''' <summary>
''' Degree up-down built on Tk_NUDwithMinMax: the unit stays "°" whatever a caller sets, and 360 or
''' -360 wraps to 0 on each change before user changes are reported. Angle adds 360 until the value
''' is non-negative, so -90 gives 270, and it gives NaN at either limit of ±360.001.
''' </summary>
Public Class Tk_AngleUDWithMinMax
    Inherits Tk_NUDwithMinMax
    Public Sub New()
        MyBase.New
        MyBase.DisplayUnitText = "°"
        Minimum = -360.001D
        Maximum = 360.001D

    End Sub

    Public Overrides Property DisplayUnitText As String
        Get
            Return MyBase.DisplayUnitText
        End Get
        Set(value As String)
            MyBase.DisplayUnitText = "°"
        End Set
    End Property


    Protected Overrides Sub IsChangingValue()
        If Value = 360 Then
            Value = 0
        End If
        If Value = -360 Then
            Value = 0
        End If

        If ValueChangedByCode Then Return
        OnValueChangedByUser()
    End Sub


    Public ReadOnly Property Angle As Double
        Get
            If Value = Maximum OrElse Value = Minimum Then Return Double.NaN
            Dim d As Double = Convert.ToDouble(Value)
            While d < 0
                d += 360.0
            End While
            Return d
        End Get
    End Property

End Class
