''' <summary>
''' Shows a progress dialog whose bar maximum is the step count. Each assignment to DisplayStepName
''' advances the bar by one and repaints at once through Update. Callers should assign at most
''' StepCount times, because a ProgressBar rejects a Value above its Maximum.
''' </summary>
Public Class SelteRenWaitingForm

    Public Property DisplayStepName As String
        Get
            Return LabelStepName.Text
        End Get
        Set(value As String)
            Me.ProgressBarDisplay.Value += 1
            Me.LabelStepName.Text = value
            Me.Update()
        End Set
    End Property

    Public Sub New(Icon As Icon, Optional DisplayTitle As String = "Please wait...", Optional DisplayStepName As String = "", Optional StepCount As Integer = 10)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = DisplayTitle
        Me.LabelStepName.Text = DisplayStepName
        Me.ProgressBarDisplay.Maximum = StepCount
        If Icon IsNot Nothing Then Me.Icon = Icon
        Me.Update()
    End Sub
End Class
