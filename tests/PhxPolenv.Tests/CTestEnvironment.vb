Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.Serialization

''' <summary>
''' Shared set-up: fresh folders under one temp root, an agency that knows only its server folder
''' (no database is opened), and calls into a class's private steps.
''' </summary>
Public Class CTestEnvironment
    Private Shared ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "polenvtests_" & Guid.NewGuid.ToString("N"))

    Public Shared Function NewFolder() As String
        Dim sPath As String = Path.Combine(msRoot, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' An agency object whose ServerDirectory is sServerDirectory; nothing else is set up, so only
    ''' the GLOBAL paths resolve.
    ''' </summary>
    Public Shared Function AgencyWithServerDirectory(ByVal sServerDirectory As String) As PhxLibS.CAgency
        Dim clsAgency As PhxLibS.CAgency = CType(FormatterServices.GetUninitializedObject(GetType(PhxLibS.CAgency)), PhxLibS.CAgency)
        GetType(PhxLibS.CAgency).GetField("mclsCDKey", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(clsAgency, New PhxLibS.CKeyCode)
        clsAgency.ServerDirectory = sServerDirectory
        Return clsAgency
    End Function

    ''' <summary>
    ''' Runs a private method and lets its own exception through.
    ''' </summary>
    Public Shared Function CallPrivate(ByVal obj As Object, ByVal sMethod As String, ByVal ParamArray args() As Object) As Object
        Try
            Return obj.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(obj, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function
End Class
