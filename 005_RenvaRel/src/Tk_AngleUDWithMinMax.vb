''' <summary>
''' Implements a degree-valued spinner on top of the sentinel-aware base. The unit text is pinned to
''' "°" whatever is assigned to it. The range is ±360.001, so that the Unset and Various sentinels
''' lie just beyond ±360. Exact ±360 entries wrap to 0. Angle returns NaN for either sentinel, and
''' otherwise adds 360 to negatives, so -90 reads as 270.
''' </summary>
Public Class Tk_AngleUDWithMinMax
    Inherits Tk_NUDwithMinMax

    Sub New()
        MyBase.New
        MyBase.DisplayUnitText = "°"
        Me.Minimum = -360.001D
        Me.Maximum = 360.001D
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
        If Me.Value = 360 Then Me.Value = 0
        If Me.Value = -360 Then Me.Value = 0
        If Not Me.ValueChangedByCode Then Me.OnValueChangedByUser()
    End Sub

    ReadOnly Property Angle As Double
        Get
            If Me.Value = Me.Maximum OrElse Me.Value = Me.Minimum Then Return Double.NaN
            Dim ReturnValue As Double = CDbl(Me.Value)
            Do Until 0 <= ReturnValue
                ReturnValue += 360
            Loop
            Return ReturnValue
        End Get
    End Property

End Class
