' Stand-in for the ASCOM Platform's astrometry utilities: the driver only creates and disposes
' the object, so it holds nothing.
Namespace ASCOM.Astrometry.AstroUtils

    Public Class AstroUtils
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
