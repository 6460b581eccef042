Imports System
Imports System.IO
Imports MelviVan


''' <summary>
''' Serves file requests for one agency, and every path a caller passes is first resolved through
''' the agency's ResolvePath.
''' </summary>
Public Class CServerFile
	Implements IPhxHandler

	Const OBJTYPE As Integer = 3000

	''' <summary>
	''' These values match the MethodType of an incoming CPhxMethod; any other value falls to the
	''' Case Else branch of HandleCall and raises a "Not implemented" error.
	''' </summary>
	Private Enum enumMethodType
		eSaveFile = 1
		eFetchFile = 2
		eDeleteFile = 3
		eCopyFile = 4
		eDirectoryList = 5
		eAppendFile = 6
		eFileExists = 7
		eFileLength = 8
		eDirectory = 9
	End Enum

	''' <summary>
	''' ReadFile is the only method that writes to this log, and it rethrows afterwards.
	''' </summary>
	Private mclsLog As New CLog(Me.GetType(), "ENTERPRISE")

	''' <summary>
	''' Set by the second constructor and replaced on every HandleCall, so an instance made with
	''' New() has no agency until HandleCall runs, and a file method called before then fails on a
	''' null reference.
	''' </summary>
	Private mclsAgency As CAgency
	Private msState	As String
	Private miErrCode As Integer
	Private msLastError As String
	Private msSourcePath As String

	''' <summary>
	''' Holds the string from the first request parameter for one call; HandleCall writes it back
	''' into that same parameter, so the caller sees any change, such as "EOF" after a fetch.
	''' </summary>
	Private Property State() As String
		Get
			Return msState
		End Get
		Set(ByVal Value As String)
			msState = Value
		End Set
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal clsAgency As CAgency)
		MyBase.New()

		mclsAgency = clsAgency
	End Sub

	''' <summary>
	''' Decodes parameter 1 as state and parameter 2 as path, then dispatches on MethodType. Integer
	''' replies follow the Visual Basic convention of -1 for True and 0 for False.
	''' </summary>
	Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
		Dim clsReply As New CPhxParam
		mclsAgency = clsAgency

		Try
			With clsMethod
				' State is the first parameter of all requests or responses
				State = CStr(.Params(1).DeSerializeParamData())

				' Path is the second parameter of all requests or responses
				Dim sPath As String = CStr(.Params(2).DeSerializeParamData())

				Select Case .MethodType
					Case enumMethodType.eSaveFile
						' Third parameter should be the file data
						Dim bOverwrite As Boolean = False
						Dim sFileAddedID As String = ""
						Dim bytaStream() As Byte = CType(.Params(3).DeSerializeParamData(True), Byte())

						' Parameters 4 (overwrite) and 5 (temp file ID) are optional: with 3
						' parameters neither is read, and with 4 only the flag is read.
						If .Params.Count > 3 Then
							bOverwrite = CBool(.Params(4).DeSerializeParamData(True))
						End If

						If .Params.Count > 4 Then
							sFileAddedID = CStr(.Params(5).DeSerializeParamData())
						End If

						' SaveFile returns True or throws, so a failed save reaches the caller as
						' an exception rather than a 0 reply.
						If SaveFile(sPath, bytaStream, bOverwrite, sFileAddedID) Then
							clsReply.SerializeIntegerParam(-1)
						Else
							clsReply.SerializeIntegerParam(0)
						End If

					Case enumMethodType.eFetchFile
						Try
							' Return the data
							clsReply.SerializeBinaryParam(ReadFile(sPath))
							' Set as EOF so future calls are not necessary.
							State = "EOF"
						Catch e As Exception
							' The outer Catch adds its own prefix, giving
							' "<CServerFile.HandleCall> Unable to read file: ...".
							Throw New Exception("Unable to read file: " & e.Message)
						End Try

					Case enumMethodType.eDeleteFile
						' Parameter 3 is the force flag; DeleteFile also reports success when the
						' file was never there.
						If DeleteFile(sPath, CBool(.Params(3).DeSerializeParamData(True))) Then
							clsReply.SerializeIntegerParam(-1)
						Else
							clsReply.SerializeIntegerParam(0)
						End If

					Case enumMethodType.eCopyFile
						' Parameter 3 is the destination path, resolved through the agency like
						' the source.
						If CopyFile(sPath, CStr(.Params(3).DeSerializeParamData())) Then
							clsReply.SerializeIntegerParam(-1)
						Else
							clsReply.SerializeIntegerParam(0)
						End If

					Case enumMethodType.eDirectoryList
						Dim clsBag As New CRPCBag

						' False returns names and comments only; eDirectory passes True to include
						' each file's bytes.
						DirectoryList(sPath, False, clsBag)
						clsReply.SerializeRPCBag(clsBag)
					Case enumMethodType.eAppendFile
						' Third parameter should be the file data
						Dim bytaStream() As Byte = CType(.Params(3).DeSerializeParamData(True), Byte())

						' FileMode.Append creates a missing file and writes at its end; the Using
						' block closes the stream before the reply is built.
						Using stmFile As FileStream = OpenFile(sPath, FileMode.Append)
							stmFile.Write(bytaStream, 0, bytaStream.Length)
						End Using
						clsReply.SerializeIntegerParam(-1)
					Case enumMethodType.eFileExists
						Try
							' Return the data
							clsReply.SerializeBinaryParam(FileExists(sPath))
						Catch e As Exception
							Throw New Exception("Unable to read file: " & e.Message)
						End Try
					Case enumMethodType.eFileLength
						Using stmFile As FileStream = OpenFile(sPath, FileMode.Open)
							' CInt throws OverflowException for files longer than 2,147,483,647
							' bytes, and the outer Catch reports it.
							clsReply.SerializeIntegerParam(CInt(stmFile.Length))
						End Using
					Case enumMethodType.eDirectory
						Dim clsBag As New CRPCBag

						DirectoryList(sPath, True, clsBag)
						clsReply.SerializeRPCBag(clsBag)
					Case Else
						' Example: ObjType 3 and MethodType 10 give "Not implemented MethodRef:
						' 3010".
						Throw New Exception("Not implemented MethodRef: " & .ObjType * 1000 + .MethodType)
				End Select

				' State is returned in the environment
				.Params(1).SerializeStringParam(State)

				Return clsReply
			End With
		Catch e As Exception
			' Every failure leaves as a plain Exception with this prefix, so callers get only the
			' message text, not the original exception type.
			Throw New Exception("<CServerFile.HandleCall> " & e.Message)
		End Try

	End Function


	Public Function CompleteFileSpec(ByVal sFileSpec As String) As String

		Return mclsAgency.ResolvePath(sFileSpec)

	End Function

	''' <summary>
	''' Reads the whole file into memory. A zero-length file gives Dim bytaData(-1), which is an
	''' empty array, and the read copies nothing.
	''' </summary>
	Public Function ReadFile(ByVal sFileSpec As String) As Byte()

		Dim sTrueFileSpec As String
		Dim stmInputStream As FileStream

		Try
			sTrueFileSpec = CompleteFileSpec(sFileSpec)
			stmInputStream = New FileStream(sTrueFileSpec, FileMode.Open, FileAccess.Read, FileShare.Read)

			Dim bytaData(CInt(stmInputStream.Length - 1)) As Byte
			stmInputStream.Read(bytaData, 0, CInt(stmInputStream.Length))
			stmInputStream.Close()

			Return bytaData

		Catch e As Exception
			' Logs the caller's unresolved path, then rethrows.
			mclsLog.LogError("Failed to read file: " + sFileSpec, e)
			Throw e
		End Try
	End Function

	Public Function OpenFile(ByVal sFileSpec As String, ByVal eMode As FileMode) As FileStream
		Dim sTrueFileSpec As String
		Dim stmInputStream As FileStream

		sTrueFileSpec = CompleteFileSpec(sFileSpec)

		' Uses the FileStream defaults for access and sharing; the caller owns the stream and must
		' close it, as HandleCall does with Using.
		stmInputStream = New FileStream(sTrueFileSpec, eMode)

		Return stmInputStream

	End Function

	Public Function CopyFile(ByVal sFileSpec As String, ByVal sCopyToFileSpec As String) As Boolean
		Dim bRetVal As Boolean = False
		Dim eMode As System.IO.FileMode = System.IO.FileMode.CreateNew
		Dim sTrueFileSpec, sTrueCopyToFileSpec As String

		sTrueFileSpec = CompleteFileSpec(sFileSpec)
		sTrueCopyToFileSpec = CompleteFileSpec(sCopyToFileSpec)

		Try

			' A missing source throws inside the Try, so its message is wrapped a second time by
			' the Catch below.
			If System.IO.File.Exists(sTrueFileSpec) Then
				' Overwrites any existing destination, then resets its attributes to Normal so a
				' read-only source does not leave a read-only copy.
				My.Computer.FileSystem.CopyFile(sTrueFileSpec, sTrueCopyToFileSpec, overwrite:=True)
				System.IO.File.SetAttributes(sTrueCopyToFileSpec, FileAttributes.Normal)
			Else
				Throw New Exception("CServerFile.CopyFile: File '" & sFileSpec & "' does not exist! -- Copy aborted.")
			End If
		Catch ex As Exception
			Throw New Exception($"CServerFile.CopyFile: Unexpected error during Copy '{ex.Message}' - Aborted!")
		End Try

		Return True

	End Function
	Public Function FileExists(ByVal sFileSpec As String) As Boolean

		Dim bRetVal As Boolean = False
		Dim sTrueFileSpec As String = CompleteFileSpec(sFileSpec)
		Dim bExists As Boolean = False

		Try
			bExists = System.IO.File.Exists(sTrueFileSpec)
		Catch ex As Exception
			Throw New Exception($"CServerFile.FileExists: Unexpected error during File Existance Check '{ex.Message}' - Aborted!")
		End Try

		Return bExists

	End Function

	Public Function DirectoryList(ByVal sDirectory As String, ByVal bReturnFiles As Boolean, ByRef clsBag As CRPCBag) As Boolean

		Dim bRetVal As Boolean = False
		Dim eMode As System.IO.FileMode = System.IO.FileMode.CreateNew

		Try
			' A missing directory is created rather than reported, so listing a new folder returns
			' True and a count of 0.
			sDirectory = CompleteFileSpec(sDirectory)
			If Not My.Computer.FileSystem.DirectoryExists(sDirectory) Then
				My.Computer.FileSystem.CreateDirectory(sDirectory)
			End If
			If My.Computer.FileSystem.DirectoryExists(sDirectory) Then
				Dim fileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sDirectory)
				Dim fileInfo As System.Diagnostics.FileVersionInfo = Nothing
				' Bag layout is the file count, then for each file its name, its version-info
				' Comments and, when bReturnFiles is True, its bytes; readers must take the fields
				' in this order.
				clsBag.AddLong(fileList.Count)
				For Each fileName As String In fileList
					fileInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fileName)
					' Only the name part is sent, so "C:\Data\a.txt" becomes "a.txt"; the bytes
					' are then reread by combining that name with the resolved directory.
					fileName = My.Computer.FileSystem.GetName(fileName)
					clsBag.AddString(fileName)
					If fileInfo IsNot Nothing Then
						clsBag.AddString(fileInfo.Comments)
					Else
						clsBag.AddString("")
					End If
					If bReturnFiles Then clsBag.AddByteArray(My.Computer.FileSystem.ReadAllBytes(My.Computer.FileSystem.CombinePath(sDirectory, fileName)))
				Next


				bRetVal = True
			End If
		Catch ex As Exception
			Throw New Exception($"CServerFile.DirectoryList: Unexpected error during List Fetch '{ex.Message}' - Aborted!")
		End Try

		Return bRetVal

	End Function

	Public Function SaveFile(ByVal sFileSpec As String, ByVal clsStream() As Byte, Optional ByVal bOverwrite As Boolean = False, Optional ByVal sFileAddedID As String = "") As Boolean
		Dim bRetVal As Boolean = False
		Dim eMode As System.IO.FileMode = System.IO.FileMode.CreateNew
		Dim sTrueFileSpec As String
		Dim bExists As Boolean

		sTrueFileSpec = CompleteFileSpec(sFileSpec)

		Try
			' An empty payload with a temp file ID means the data is taken from a file already
			' placed in the agency's Temp folder.
			If clsStream.Length = 0 AndAlso sFileAddedID.Length > 0 Then
				Dim sTempPath As String = mclsAgency.ResolvePath("Temp")
				Dim sTempRoot As String = Path.GetFullPath(sTempPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
				' Rejects IDs that escape Temp: with root "C:\Agency\Temp\", the ID "..\x.txt"
				' resolves to "C:\Agency\x.txt", which does not start with the root.
				If Not Path.GetFullPath(sTempPath & "\" & sFileAddedID).StartsWith(sTempRoot, StringComparison.OrdinalIgnoreCase) Then
					Throw New Exception("Invalid temp file ID '" & sFileAddedID & "'.")
				End If
				Dim clsServerFile As New CServerFile(mclsAgency)
				' Reads through a second instance that shares the agency; the temp file is then
				' deleted, so each ID works once.
				clsStream = clsServerFile.ReadFile("Temp\" & sFileAddedID)
				clsServerFile = Nothing
				If System.IO.File.Exists(sTempPath & "\" & sFileAddedID) Then
					System.IO.File.Delete(sTempPath & "\" & sFileAddedID)
				End If
			End If

			Dim sPath As String
			' Keeps everything before the last backslash, so "C:\A\B\f.txt" gives "C:\A\B"; a path
			' with no backslash passes -1 to Left, which throws, and the Catch wraps the error.
			sPath = Left(sTrueFileSpec, InStrRev(sTrueFileSpec, "\") - 1)
			If Not Directory.Exists(sPath) Then
				Directory.CreateDirectory(sPath)
			End If

			bExists = System.IO.File.Exists(sTrueFileSpec)
			' An existing file with overwrite uses Create to truncate it, a missing file keeps
			' CreateNew, and an existing file without overwrite throws.
			If bExists And bOverwrite Then eMode = FileMode.Create
			If eMode = FileMode.Create Or Not bExists Then
				Dim dout As New FileStream(sTrueFileSpec, eMode)
				dout.Write(clsStream, 0, clsStream.Length)
				dout.Close()
			Else
				Throw New Exception("CServerFile.SaveFile: File '" & sFileSpec & "' already exists - save aborted.")
			End If
		Catch ex As Exception
			Throw New Exception("CServerFile.SaveFile: Unexpected error during save '" & ex.Message & "' - Save Aborted")
		End Try

		Return True

	End Function

	Public Function DeleteFile(ByVal sFileSpec As String, ByVal bForce As Boolean) As Boolean
		Dim sTrueFileSpec As String

		sTrueFileSpec = CompleteFileSpec(sFileSpec)

		Try
			If System.IO.File.Exists(sTrueFileSpec) Then
				' Force clears attributes such as ReadOnly so that Delete can remove the file.
				If bForce Then System.IO.File.SetAttributes(sTrueFileSpec, FileAttributes.Normal)
				System.IO.File.Delete(sTrueFileSpec)
			End If
		Catch ex As Exception
			Throw ex
		End Try

		' Also returns True when the file did not exist.
		Return True

	End Function
End Class
