' Shows a list of strings in a dialog and reports the choice when the form closes. The closing
' handler copies the selected entry into SelectedItem and sets ValidResult, so callers read both
' after the form is gone. A double-click raises ListBoxAttr_DblClick and, when CloseAfterSelection
' is set, closes the form, which runs that same capture.
Imports System.Windows.Forms

Public Class ListBoxForm


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.Text = ""
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(Items As List(Of String), Title As String, CloseAfterSelection As Boolean, Optional Icon As Drawing.Icon = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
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

    Private Sub ListBoxForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' With nothing selected, ListBoxAttr.SelectedItem is Nothing and ToString throws, so
            ' the catch stores a placeholder text and sets ValidResult to False.
            Me.SelectedItem = ListBoxAttr.SelectedItem.ToString
            ValidResult = True
        Catch ex As Exception
            Me.SelectedItem = "No Attribute Selected"
            ValidResult = False
        End Try
    End Sub


    Public Event ListBoxAttr_DblClick()
    Sub ListBoxAttr_DoubleClick(sender As Object, e As EventArgs) Handles ListBoxAttr.DoubleClick

        RaiseEvent ListBoxAttr_DblClick()
        If Me.CloseAfterSelection Then
            Me.Close()
        End If

    End Sub
End Class
