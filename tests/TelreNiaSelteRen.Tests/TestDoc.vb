''' <summary>
''' A new stand-in document per test, and the console input/output around a call.
''' </summary>
Module TestDoc
    Function NewDoc() As RhinoDoc
        Return RhinoDoc.Create(Nothing)
    End Function

    Function AddLine(doc As RhinoDoc, x0 As Double, y0 As Double, x1 As Double, y1 As Double, Optional attributes As ObjectAttributes = Nothing) As CurveObject
        Return CType(doc.Objects.Find(doc.Objects.Add(New LineCurve(New Point3d(x0, y0, 0), New Point3d(x1, y1, 0)), If(attributes, New ObjectAttributes))), CurveObject)
    End Function

    Function Pt(x As Double, y As Double, Optional z As Double = 0) As Point3d
        Return New Point3d(x, y, z)
    End Function

    Sub Near(expected As Point3d, actual As Point3d, Optional tolerance As Double = 0.000001)
        Assert.True(expected.DistanceTo(actual) < tolerance, String.Format("expected {0}, got {1}", expected, actual))
    End Sub

    ''' <summary>Runs action with input on standard input and returns what it wrote.</summary>
    Function WithConsole(input As String, action As Action) As String
        Dim oldOut = Console.Out, oldIn = Console.In
        Dim written As New IO.StringWriter()
        Console.SetOut(written)
        Console.SetIn(New IO.StringReader(input))
        Try
            action()
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return written.ToString()
    End Function
End Module
