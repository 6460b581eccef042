Imports System.IO

''' <summary>
''' Locks a region of a stream against other processes while it lives. Disposing it flushes the
''' stream and unlocks the region; the stream stays open and belongs to the caller.
''' </summary>
Public Class CFileExtentLock : Implements IDisposable

  Private mclsFileStream As FileStream
  Private mlPosition As Long
  Private mlLength As Long

  Public Sub New(ByVal clsFileStream As FileStream, ByVal lPosition As Long, ByVal lLength As Long)
    mclsFileStream = clsFileStream
    mlPosition = lPosition
    mlLength = lLength
    mclsFileStream.Lock(mlPosition, mlLength)
  End Sub

  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The flush and unlock run once; later Dispose calls do nothing.
        mclsFileStream.Flush()
        mclsFileStream.Unlock(mlPosition, mlLength)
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
