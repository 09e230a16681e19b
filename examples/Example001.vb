Imports DordaNo

''' <summary>
''' 001: shows ListBoxForm with the items given on the command line; prints the chosen item and ValidResult when it closes.
''' </summary>
Module Example001
    Function Run(args As String()) As Integer
        Dim form As New ListBoxForm(args.ToList(), "Pick an item (double-click)", True)
        form.ShowDialog()
        Console.WriteLine("SelectedItem: " & form.SelectedItem)
        Console.WriteLine("ValidResult: " & form.ValidResult)
        Return 0
    End Function
End Module
