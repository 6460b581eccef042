' Declares the single handler call: it takes raw request bytes, a CPhxMethod, a CAgency and an
' employee ID, and returns a CPhxParam.
Option Explicit On

Imports PHXPolicyCfg.CPolConfig

Public Interface IPhxHandler

    Function HandleCall( _
        ByVal bytaPhxReq() As Byte, _
        ByVal clsCommandInfo As PhxLibS.CPhxMethod, _
        ByVal clsAgency As PhxLibS.CAgency, _
        ByVal iEmployeeId As Integer) _
            As PhxLibS.CPhxParam

End Interface
