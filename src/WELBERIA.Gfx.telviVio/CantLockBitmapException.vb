''' <summary>
''' Thrown by WELBERIABitmapClass.GetBits when GDI+ can't lock the bitmap's bits.
''' </summary>
Public Class CantLockBitmapException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
