' Sets an object's public fields and properties and calls its methods through reflection, driven
' by an XML document. Configure finds the first element, and ConfigureObject walks that element's
' children. Each child's name is matched to a member of the target, and the element's data becomes
' a field value, a property value or method arguments. A value comes from a "value" attribute, or
' from a "type" attribute that creates an object, which is then configured from its own children
' by re-entering ConfigureObject on the same reader. Failures are logged per element, so the walk
' goes on with the next sibling.
Imports System.Xml
Imports System.Reflection

Public Class CXmlConfigProcessor
	Private mclsLog As CLog

	Public Sub New()
		mclsLog = New CLog(Me.GetType(), "ENTERPRISE")
	End Sub
	Public Sub New(ByVal clsLog As CLog)
		mclsLog = clsLog
	End Sub

	Public Sub Configure(ByVal clsTarget As Object, _
						 ByVal clsReader As XmlReader)
		Try

			' Nodes before the root, such as comments and declarations, are skipped. Exit Sub ends
			' the scan after the first element's subtree, so anything after that subtree is never
			' read.
			Do While clsReader.Read
				Select Case clsReader.NodeType
					Case XmlNodeType.Element
						ConfigureObject(clsTarget, clsReader)
						Exit Sub
					Case XmlNodeType.Comment
					Case Else

				End Select
			Loop

		Catch ex As Exception
			If Not mclsLog Is Nothing Then mclsLog.LogError("Exception occurred while looking for root element.", ex)
		End Try
	End Sub

	Public Sub Configure(ByVal clsTarget As Object, _
						 ByVal sUri As String)

		Using clsReader As XmlTextReader = New XmlTextReader(sUri)
			' With no resolver, the reader does not fetch external DTDs or entities that the
			' document references.
			clsReader.XmlResolver = Nothing
			Configure(clsTarget, clsReader)
		End Using

	End Sub

	Private Sub ConfigureObject(ByVal clsTarget As Object, _
								ByVal clsReader As XmlReader)

		' Children sit one level below the current element. When Depth drops under that, the
		' reader is on this element's end tag. For example, with the root at depth 0, its children
		' are at depth 1, and reading the root end tag at depth 0 returns.
		Dim nInteresting As Integer = clsReader.Depth + 1

		Do While clsReader.Read
			If clsReader.Depth < nInteresting Then
				Exit Sub
			End If

			' The name is captured before processing, because handlers may advance the reader and
			' the log must name the failing element.
			Dim sNodeName As String = clsReader.Name
			Try

				Select Case clsReader.NodeType

					Case XmlNodeType.Element
						ProcessMemberNode(clsTarget, clsReader)
				End Select

			Catch ex As Exception
				If Not mclsLog Is Nothing Then mclsLog.LogError("Exception occurred while processing element <" & sNodeName & ">.", ex)
			End Try

		Loop
	End Sub

	Private Sub ProcessMemberNode(ByVal clsTarget As Object, _
								  ByVal clsReader As XmlReader)

		Dim sName As String = clsReader.Name
		' An element naming no member gives Nothing, which matches none of the branches below, so
		' the element is ignored.
		Dim clsMember As MemberInfo = ResolveMember(clsTarget, sName)

		If TypeOf clsMember Is FieldInfo Then
			ProcessFieldNode(clsReader, clsTarget, CType(clsMember, FieldInfo))
		ElseIf TypeOf clsMember Is PropertyInfo Then
			ProcessPropertyNode(clsReader, clsTarget, CType(clsMember, PropertyInfo))
		ElseIf TypeOf clsMember Is MethodInfo Then
			ProcessMethodNode(clsReader, clsTarget, CType(clsMember, MethodInfo))
		End If

	End Sub

	Private Function ResolveMember(ByVal clsTarget As Object, _
								   ByVal sMethodName As String) As MemberInfo
		Dim clsMember As MemberInfo = Nothing
		Dim clsType As Type = clsTarget.GetType

		Dim lclsMembers As IList(Of MemberInfo) = clsType.GetMember(sMethodName)
		If lclsMembers.Count > 0 Then
			' For overloaded methods, only the first match in the order GetMember returns is used.
			clsMember = lclsMembers(0)
		End If

		Return clsMember
	End Function

	Private Sub ProcessFieldNode(ByVal clsReader As XmlReader, _
								 ByVal clsTarget As Object, _
								 ByVal clsMember As FieldInfo)
		Dim oValue As Object = Nothing
		Try

			oValue = GetValueFromReader(clsReader)
			If oValue.GetType IsNot clsMember.FieldType Then
				' Attribute values arrive as strings. For example, value="30" on an Integer field
				' becomes 30 here.
				oValue = Convert.ChangeType(oValue, clsMember.FieldType)
			End If
			clsMember.SetValue(clsTarget, oValue)

		Catch ex As Exception
			mclsLog.LogError("Exception while setting field '" & clsMember.Name & "'.", ex)
		End Try

	End Sub

	Private Sub ProcessPropertyNode(ByVal clsReader As XmlReader, _
									ByVal clsTarget As Object, _
									ByVal clsMember As PropertyInfo)
		Dim oValue As Object = Nothing
		Try
			oValue = GetValueFromReader(clsReader)

			If oValue.GetType IsNot clsMember.PropertyType Then
				' An enum type's BaseType is System.Enum, so enum properties are parsed by member
				' name, such as value="Read".
				If (clsMember.PropertyType.BaseType IsNot GetType([Enum])) Then
					If TypeOf oValue Is IConvertible Then
						oValue = Convert.ChangeType(oValue, clsMember.PropertyType)
					End If
				Else
					oValue = [Enum].Parse(clsMember.PropertyType, CStr(oValue))
				End If
			End If

			clsMember.SetValue(clsTarget, oValue, Nothing)
		Catch ex As Exception
			mclsLog.LogError("Exception while setting property '" & clsMember.Name & "'.", ex)
		End Try

	End Sub

	Private Sub ProcessMethodNode(ByVal clsReader As XmlReader, _
								  ByVal clsTarget As Object, _
								  ByVal clsMember As MethodInfo)
		Try
			Dim oArguments() As Object = CType(GetArgumentsFromReader(clsReader, clsMember), Object())
			Try
				clsMember.Invoke(clsTarget, oArguments)
			Catch ex As Exception
				mclsLog.LogError("Exception while calling method '" & clsMember.Name & "'.", ex)
			End Try
		Catch ex As Exception
			mclsLog.LogError("Exception while getting method arguments for '" & clsMember.Name & "'.", ex)
		End Try
	End Sub

	Private Function GetValueFromReader(ByVal clsReader As XmlReader) As Object
		Dim clsType As Type = Nothing
		Dim sTypeAttr As String
		Dim sValue As String
		Dim oValue As Object = Nothing

		' A "value" attribute takes precedence, and "type" is only consulted when it is absent.
		oValue = clsReader.GetAttribute("value")

		If oValue Is Nothing Then
			sTypeAttr = clsReader.GetAttribute("type")
			If Not sTypeAttr Is Nothing Then
				Try
					clsType = Type.GetType(sTypeAttr)
					' Activator.CreateInstance needs a public parameterless constructor.
					' Type.GetType resolves names outside the calling assembly and the core
					' library only when they are assembly-qualified.
					oValue = Activator.CreateInstance(clsType)
				Catch ex As Exception
					mclsLog.LogError("Exception while creating instance of '" & sTypeAttr & "'.", ex)
				End Try
				' The reader only moves into the subtree when the element has children, and it
				' ends on this element's end tag.
				If Not clsReader.IsEmptyElement Then ConfigureObject(oValue, clsReader)
			End If
		End If

		If TypeOf oValue Is String Then
			sValue = CStr(oValue)
			' Only string results get the macro substitution; created objects are returned as
			' built.
			oValue = ReplaceParameters(sValue)
		End If

		Return oValue

	End Function

	Private Function GetArgumentsFromReader(ByVal clsReader As XmlReader, _
											ByVal clsMember As MethodInfo) As Object
		Dim clsParam As ParameterInfo
		Dim lclsParams() As ParameterInfo
		Dim oValue As Object = Nothing
		lclsParams = clsMember.GetParameters
		' The array holds one slot per parameter, so a method with no parameters gets an empty
		' array.
		Dim oArguments(lclsParams.Length - 1) As Object
		For Each clsParam In lclsParams
			' Each parameter takes the attribute with its exact name, as an unconverted string.
			' Parameters with no matching attribute stay Nothing.
			oValue = clsReader.GetAttribute(clsParam.Name)
			oArguments(clsParam.Position) = oValue
		Next
		' A single-parameter method with no matching attribute takes its argument from value or
		' type, just like a property.
		If lclsParams.Length = 1 AndAlso oArguments(0) Is Nothing Then
			oValue = GetValueFromReader(clsReader)
			oArguments(0) = oValue
		End If
		Dim nInteresting As Integer = clsReader.Depth + 1
		' An empty element has no children, so reading on would consume its following siblings.
		Dim bEmpty As Boolean = clsReader.IsEmptyElement
		Do While Not bEmpty AndAlso clsReader.Read
			If clsReader.Depth < nInteresting Then
				Exit Do
			End If
			Select Case clsReader.NodeType
				Case XmlNodeType.Element
					' Child elements named after parameters overwrite values taken from
					' attributes. Unknown names are only warned about.
					clsParam = FindParameter(lclsParams, clsReader.Name)
					If Not clsParam Is Nothing Then
						oValue = GetValueFromReader(clsReader)
						oArguments(clsParam.Position) = oValue
					Else
						mclsLog.LogWarn("Parameter '" & clsReader.Name & "' does not exist in method '" & clsMember.Name & "'.")
					End If
				Case Else
			End Select
		Loop
		Return oArguments
	End Function

	Private Function FindParameter(ByVal clsParameters As IList(Of ParameterInfo), _
								   ByVal sName As String) As ParameterInfo
		Dim clsParam As ParameterInfo
		For Each clsParam In clsParameters
			If clsParam.Name = sName Then
				Return clsParam
			End If
		Next
		Return Nothing
	End Function

	Private Function ReplaceParameters(ByVal sParameterizedValue As String) As String
		Dim sResult As String
		' The only token replaced is %MACHINENAME%. On host SRV1, "log_%MACHINENAME%.txt" becomes
		' "log_SRV1.txt".
		sResult = sParameterizedValue.Replace("%MACHINENAME%", Environment.MachineName)
		Return sResult
	End Function
End Class
