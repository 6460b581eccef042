''' <summary>
''' Derives from System.Exception, adding only a parameterless constructor that calls the base one.
''' </summary>
Friend Class CEncryptionException
	Inherits System.Exception
	Public Sub New()
		MyBase.New()
	End Sub
End Class
