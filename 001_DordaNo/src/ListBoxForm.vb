''' <summary>
''' Shows a list of strings for the user to pick from and reports the pick once the form closes.
''' Callers fill it through the constructor and can handle the double-click event. After closing
''' they read SelectedItem and ValidResult, which only the closing handler sets.
''' </summary>
Public Class ListBoxForm

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = ""
    End Sub

    ''' <summary>
    ''' Title replaces the blank caption that the parameterless constructor sets, and the icon is
    ''' shown only when one is passed.
    ''' </summary>
    Sub New(Items As List(Of String), Title As String, CloseAfterSelection As Boolean, Optional Icon As Icon = Nothing)
        InitializeComponent()

        Me.Text = Title
        ListBoxAttr.Items.AddRange(Items.ToArray)

        _CloseAfterSelection = CloseAfterSelection
        If Icon IsNot Nothing Then
            Me.ShowIcon = True
            Me.Icon = Icon

        End If


    End Sub

    Public Property CloseAfterSelection As Boolean

    Public Property SelectedItem As String = ""

    Public Property ValidResult As Boolean = False


    Private Sub ListBoxForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        Try
            ' If nothing is selected, SelectedItem stays empty and ValidResult stays False.
            If ListBoxAttr.SelectedItem IsNot Nothing Then
                SelectedItem = ListBoxAttr.SelectedItem.ToString
                ValidResult = True
            End If

        Catch ex As Exception
            SelectedItem = "No Attribute Selected"
            ValidResult = False
        End Try

    End Sub


    Public Event ListBoxAttr_DblClick()
    Public Sub ListBoxAttr_DoubleClick(sender As Object, e As EventArgs) Handles ListBoxAttr.DoubleClick

        RaiseEvent ListBoxAttr_DblClick()
        If CloseAfterSelection = True Then
            Me.Close()

        End If
    End Sub

End Class
