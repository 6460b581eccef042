Imports System.Globalization
Imports System.Threading

''' <summary>
''' What the four programs that the policy engine runs from the server's folder share: they run as
''' the server does (its culture and folder), and open the agency as the server and the Process
''' Manager service open it: CAgencyFactory, on the registry values of CServerSettings, the
''' databases through CDBSecure's credential files.
''' </summary>
Public Module MProgram

    ''' <summary>Sets the server's culture and folder and opens the agency of the ID.</summary>
    Public Function OpenAgency(ByVal iAgencyID As Integer) As CAgency
        ' The code writes and parses its dates as MM/dd/yyyy, as in the server.
        Dim clsCulture As New CultureInfo("en-US")
        CultureInfo.DefaultThreadCurrentCulture = clsCulture
        CultureInfo.DefaultThreadCurrentUICulture = clsCulture
        Thread.CurrentThread.CurrentCulture = clsCulture
        Thread.CurrentThread.CurrentUICulture = clsCulture
        ' The programs lie in the server's folder, which the settings name folders relative to.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory

        Dim clsAgency As CAgency = New CAgencyFactory().GetAgency(iAgencyID)
        If clsAgency Is Nothing Then Throw New ApplicationException("There is no agency " & iAgencyID & ".")
        Return clsAgency
    End Function

End Module
