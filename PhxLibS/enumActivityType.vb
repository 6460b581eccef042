' Declares activity outcome codes. Claims and policies both use 1, 2 and 3 for success, warning
' and failure.
Option Strict On

Public Enum enumClaimActivityType
    ipSuccess = 1
    ipWarn = 2
    ipFail = 3
End Enum


Public Enum enumPolicyActivityType
    ipSuccess = 1
    ipWarn = 2
    ipFail = 3
    ipDebug = 4
    ipDPA = 5
    paBillingActivity = 6
    CompanyMessages = 7
    ' Names the policy engine and handlers use
    paGeneral = ipSuccess
    paException = ipWarn
    paImportingError = ipFail
    eFailure = ipFail
End Enum
