''' <summary>
''' Shows a progress window: the constructor sets the title, first step text and bar maximum, then
''' each DisplayStepName assignment advances the bar one step.
''' </summary>
Public Class SelteRenWaitingForm
    Public Property DisplayStepName() As String
        Get
            Return Me.LabelStepName.Text
        End Get
        Set(ByVal value As String)
            'refresh UI
            Me.ProgressBarDisplay.Value += 1
            Me.LabelStepName.Text = value
            ' Update repaints at once, while the UI thread stays busy.
            Me.Update()
        End Set
    End Property

    Public Sub New(Icon As Icon, Optional DisplayTitle As String = "Please wait...",
                   Optional DisplayStepName As String = "",
                   Optional StepCount As Integer = 10)

        ' This call is required by the designer.
        InitializeComponent()

        'page setup
        Me.Text = DisplayTitle
        Me.LabelStepName.Text = DisplayStepName
        Me.ProgressBarDisplay.Maximum = StepCount
        If Icon IsNot Nothing Then
            Me.Icon = Icon
        End If

        'refresh UI
        Me.Update()
    End Sub

End Class
