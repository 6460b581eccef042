' Assigns fixed numbers 1 to 31 to object kinds such as clients, claims, documents, policies and
' notes, plus aliases for some of them.
Option Strict On

Public Enum enumObjectTypes
    otClient = 1
    otIndividual = 2
    otAddress = 3
    otPhone = 4
    otClaim = 5
    otDocument = 6
    otUniqueData = 7
    otInvoice = 8
    otPayment = 9
    otRefundCheck = 10
    otClientJournalEntry = 11
    otDBEntry = 12
    otClientBeginningBalance = 13
    otDirectAdvance = 14
    otPayPlan = 15
    otPolicy = 16
    otContact = 17
    otNote = 18
    otAppointment = 19
    otTodoList = 20
    otMessage = 21
    otLetter = 22
    otUserPermissions = 23
    otUserPreferences = 24
    otAppSettings = 25
    otFile = 26
    otSession = 27
    otAccounting = 28
    otComment = 29
    otPolicyAttachments = 30
    CommandCenter = 31
    ' Names the handlers use
    eNote = otNote
    Policy = otPolicy
    FilePath = otFile
    LetterTemplate = otLetter

End Enum
