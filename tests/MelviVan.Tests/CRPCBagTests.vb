''' <summary>
''' Values go into a CRPCBag in order, InternalData with ForSerialization turns the bag into a byte
''' array, and a bag built from those bytes hands the values back through getters called in the same
''' order. The format is read by position, not by key, so a wrong reader position would show up in
''' the final string after each recordset. The second class round-trips recordsets through
''' CADOConverter's XML and ADTG forms. It also checks that GetUpdatableRecordSet turns a read-only
''' recordset into one that takes edits.
''' </summary>
Public Class CRPCBagTests
    Public Sub New()
        CTestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub BagRoundTripsEveryKindItCarries()
        Dim clsInner As New CRPCBag
        clsInner.AddString("inner")
        Dim clsBag As New CRPCBag
        clsBag.AddString("Hello")
        clsBag.AddByte(200)
        clsBag.AddBoolean(True)
        clsBag.AddInteger(-2)
        clsBag.AddLong(-70000)
        clsBag.AddDate(#3/5/2024 11:59:58 PM#)
        ' A date of Nothing must read back as Nothing.
        clsBag.AddDate(Nothing)
        clsBag.AddByteArray(New Byte() {1, 2, 3})
        clsBag.AddPropertyBag(clsInner)
        ' The recordset sits between other values, and the trailing "end" proves reading stays
        ' aligned after it.
        clsBag.AddRecordSet(CTestEnvironment.MakeRecordset())
        clsBag.AddString("end")

        Dim baData() As Byte = Nothing
        ' InternalData fills baData through its ByRef argument.
        clsBag.InternalData(baData, CRPCBag.enumRPCBagModes.ForSerialization)
        Dim clsRead As New CRPCBag(baData)

        Assert.Equal("Hello", clsRead.GetString())
        Assert.Equal(CByte(200), clsRead.GetByte())
        Assert.True(clsRead.GetBoolean())
        ' AddInteger is read back as a Short.
        Assert.Equal(CShort(-2), clsRead.GetInteger())
        Assert.Equal(-70000, clsRead.GetLong())
        Assert.Equal(#3/5/2024 11:59:58 PM#, clsRead.GetDate())
        Assert.Equal(Nothing, clsRead.GetDate())
        Assert.Equal(New Byte() {1, 2, 3}, clsRead.GetByteArray())
        Assert.Equal("inner", clsRead.GetPropertyBag().GetString())
        Dim rs As ADODB.Recordset = clsRead.GetRecordSet()
        Assert.Equal(2, rs.RecordCount)
        Assert.Equal("One", rs.Fields("Name").Value)
        Assert.Equal("end", clsRead.GetString())
    End Sub

    <Fact>
    Public Sub DateReadsBackOnAMachineThatPutsTheDayFirst()
        Dim clsBag As New CRPCBag
        clsBag.AddDate(#12/25/2026 8:05:09 AM#)
        Dim baData() As Byte = Nothing
        clsBag.InternalData(baData, CRPCBag.enumRPCBagModes.ForSerialization)

        Dim clsCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The date is read under en-GB, where the day comes first, so reading must not depend on
        ' the thread culture. Finally restores the original culture for the tests that follow.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal(#12/25/2026 8:05:09 AM#, New CRPCBag(baData).GetDate())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = clsCulture
        End Try
    End Sub

    <Fact>
    Public Sub ClosedRecordsetInACollectionReadsBackAsNothing()
        Dim colRecordsets As New Collection
        colRecordsets.Add(CTestEnvironment.MakeRecordset())
        ' A new Recordset that was never opened is closed.
        colRecordsets.Add(New ADODB.Recordset)
        colRecordsets.Add(CTestEnvironment.MakeRecordset())
        Dim clsBag As New CRPCBag
        clsBag.AddRsCollection(colRecordsets)
        clsBag.AddString("end")

        Dim baData() As Byte = Nothing
        clsBag.InternalData(baData, CRPCBag.enumRPCBagModes.ForSerialization)
        Dim clsRead As New CRPCBag(baData)

        Dim colRead As Collection = clsRead.GetRSCollection()
        Assert.Equal(3, colRead.Count)
        ' Items are keyed RS1 to RS3 by position. The closed one reads back as Nothing, and the
        ' count stays 3.
        Assert.Null(colRead("RS2"))
        Assert.Equal("One", CType(colRead("RS3"), ADODB.Recordset).Fields("Name").Value)
        Assert.Equal("end", clsRead.GetString())
    End Sub

    <Fact>
    Public Sub NestedBagIsCountedOnce()
        Dim clsInner As New CRPCBag
        clsInner.AddString(New String("x"c, 95))
        Dim clsBag As New CRPCBag
        clsBag.AddPropertyBag(clsInner)

        Dim baData() As Byte = Nothing
        clsBag.InternalData(baData, CRPCBag.enumRPCBagModes.ForSerialization)
        ' 103 − 95 leaves 8 bytes beyond the string. DataLength equals the array length, so the
        ' nested bag's bytes are not counted twice.
        Assert.Equal(103L, clsBag.DataLength)
        Assert.Equal(103, baData.Length)
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndThrows()
        Dim clsBag As New CRPCBag(New Byte() {0, 0, 0, 9, 65})
        ' Assert.Throws requires exactly Exception, not a subclass of it.
        Assert.Throws(Of Exception)(Function() clsBag.GetString())
    End Sub
End Class

Public Class CADOConverterTests
    Public Sub New()
        CTestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub RecordsetsRoundTripThroughXmlAndAdtg()
        ' Each conversion is followed by its inverse, and both round trips must keep the rows and
        ' values.
        Dim rsXml As ADODB.Recordset = CADOConverter.XmlToRecordset(CADOConverter.RecordsetToXml(CTestEnvironment.MakeRecordset()))
        Dim rsAdtg As ADODB.Recordset = CADOConverter.AdtgBytesToRecordset(CADOConverter.RecordsetToAdtgBytes(CTestEnvironment.MakeRecordset()))
        For Each rs As ADODB.Recordset In {rsXml, rsAdtg}
            Assert.Equal(2, rs.RecordCount)
            ' MoveFirst makes no assumption about where a converted recordset is positioned.
            rs.MoveFirst()
            Assert.Equal(1, CInt(rs.Fields("ID").Value))
            Assert.Equal("One", rs.Fields("Name").Value)
        Next
    End Sub

    <Fact>
    Public Sub UpdatableRecordsetTakesEdits()
        Dim sFile As String = Path.Combine(CTestEnvironment.NewFolder(), "rs.xml")
        CTestEnvironment.MakeRecordset().Save(sFile, ADODB.PersistFormatEnum.adPersistXML)
        Dim rsReadOnly As New ADODB.Recordset
        rsReadOnly.LockType = ADODB.LockTypeEnum.adLockReadOnly
        rsReadOnly.Open(sFile)
        ' A read-only lock makes assigning a field throw.
        Assert.ThrowsAny(Of Exception)(Sub() rsReadOnly.Fields("Name").Value = "Changed")

        ' The recordset returned accepts edits and keeps both rows.
        Dim rs As ADODB.Recordset = CDatabase.GetUpdatableRecordSet(rsReadOnly)
        rs.MoveFirst()
        rs.Fields("Name").Value = "Changed"
        rs.Update()
        Assert.Equal("Changed", rs.Fields("Name").Value)
        Assert.Equal(2, rs.RecordCount)
    End Sub
End Class
