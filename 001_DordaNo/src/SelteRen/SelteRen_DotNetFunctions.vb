Namespace SelteRen
Public Module SelteRen_DotNetFunctions
    ''' <summary>
    ''' Maps a value linearly from the range fromMin..fromMax to the range toMin..toMax.
    ''' </summary>
    Public Function MapValue(fromMin As Double, fromMax As Double, toMin As Double, toMax As Double, value As Double) As Double
        Return toMin + (value - fromMin) * (toMax - toMin) / (fromMax - fromMin)
    End Function
End Module
End Namespace
