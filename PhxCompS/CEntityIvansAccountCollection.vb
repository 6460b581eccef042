' Loads the per-entity mailbox credentials from the agency database into a list of simple holder
' objects. Load runs the stored procedure and turns NULL text columns into empty strings. It adds
' an entry only when the account, user id and password are all non-empty.
Imports MelviVan
Friend Class CEntityIvansAccount
    Private miEntityId As Integer
    Private msAccount As String
    Private msUserId As String
    Private msPassword As String

    Public Property EntityId() As Integer
        Get
            Return miEntityId
        End Get
        Set(ByVal value As Integer)
            miEntityId = value
        End Set
    End Property
    Public Property Account() As String
        Get
            Return msAccount
        End Get
        Set(ByVal value As String)
            msAccount = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return msUserId
        End Get
        Set(ByVal value As String)
            msUserId = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return msPassword
        End Get
        Set(ByVal value As String)
            msPassword = value
        End Set
    End Property
End Class

Friend Class CEntityIvansAccountCollection
    Inherits List(Of CEntityIvansAccount)
    Private mclsLog As New CLog(Me.GetType(), "ENTERPRISE")
    ''' <summary>
    ''' Builds the holder from raw values and appends it.
    ''' </summary>
    Public Overloads Sub Add(ByVal nEntityId As Integer, ByVal sAccount As String, ByVal sUserId As String, ByVal sPassword As String)
        Dim clsIvansAccount As New CEntityIvansAccount
        With clsIvansAccount
            .EntityId = nEntityId
            .Account = sAccount
            .UserId = sUserId
            .Password = sPassword
        End With
        ' Passing the holder object resolves to the inherited List.Add, so this is not a recursive
        ' call.
        Me.Add(clsIvansAccount)
    End Sub
    ''' <summary>
    ''' Appends to whatever the list already holds, so calling Load twice duplicates every accepted
    ''' row.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub Load(ByVal clsDatabase As CDatabase)
        Dim iOrdinal As Integer
        Dim sAccount As String
        Dim sPassword As String
        Dim sUserId As String
        Dim nEntityId As Integer

        ' Columns are looked up by name on every row, so their order in the result set does not
        ' matter.
        Using objDataReader As IDataReader = clsDatabase.ExecuteReader("exec dbo.sPOL_GetEnterpriseIvansSettings")
            With objDataReader
                While .Read()
                    iOrdinal = .GetOrdinal("Account")
                    If Not .IsDBNull(iOrdinal) Then
                        sAccount = .GetString(iOrdinal)
                    Else
                        sAccount = ""
                    End If
                    iOrdinal = .GetOrdinal("UserID")
                    If Not .IsDBNull(iOrdinal) Then
                        sUserId = .GetString(iOrdinal)
                    Else
                        sUserId = ""
                    End If
                    iOrdinal = .GetOrdinal("Password")
                    If Not .IsDBNull(iOrdinal) Then
                        sPassword = .GetString(iOrdinal)
                    Else
                        sPassword = ""
                    End If
                    iOrdinal = .GetOrdinal("EntityID")
                    ' EntityID is read as a 16-bit value and widened to Integer.
                    nEntityId = .GetInt16(iOrdinal)
                    ' A row with any of the three text fields NULL or blank is dropped; the entity
                    ' id is read but not checked.
                    If sAccount <> "" AndAlso sUserId <> "" AndAlso sPassword <> "" Then
                        Add(nEntityId, sAccount, sUserId, sPassword)
                    End If
                End While
            End With
        End Using

    End Sub

End Class
