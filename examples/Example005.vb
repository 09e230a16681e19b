Imports RenvaRel

''' <summary>
''' 005: shows a small form holding a Tk_AngleUDWithMinMax (starting at the angle given, if any); prints Value, Text and Angle when it closes.
''' </summary>
Module Example005
    Function Run(args As String()) As Integer
        ' Wrapped in BeginInit/EndInit as a form designer does, so the box shows its text at start.
        Dim box As New Tk_AngleUDWithMinMax
        box.BeginInit()
        box.Location = New Point(10, 10)
        box.Width = 120
        box.EndInit()
        If args.Length > 0 Then box.SetValue(Double.Parse(args(0), Globalization.CultureInfo.InvariantCulture))
        Dim form As New Form With {.Text = "Angle", .ClientSize = New Size(140, 40)}
        form.Controls.Add(box)
        form.ShowDialog()
        Console.WriteLine("Value: " & box.Value)
        Console.WriteLine("Text: " & box.Text)
        Console.WriteLine("Angle: " & box.Angle)
        Return 0
    End Function
End Module
