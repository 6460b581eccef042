Imports System.IO

''' <summary>
''' Holds a stream together with a position and a length. Disposing it only flushes the stream,
''' which stays open and belongs to the caller.
''' </summary>
Public Class CFileExtentLock : Implements IDisposable

  Private mclsFileStream As FileStream
  Private mlPosition As Long
  Private mlLength As Long

  Public Sub New(ByVal clsFileStream As FileStream, ByVal lPosition As Long, ByVal lLength As Long)
    mclsFileStream = clsFileStream
    mlPosition = lPosition
    mlLength = lLength
  End Sub

  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The flush runs once; later Dispose calls do nothing.
        mclsFileStream.Flush()
      End If
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
