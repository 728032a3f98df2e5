Imports System.IO
Imports System.Xml.Serialization
Imports Dallerex.DesktopSqlCe
Imports Xunit

' The device tests share the DESKTOPSQLCE_DEVICE variable, and one of them unsets it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own device folder and a fresh
''' database from farm.sql, and Dispose removes the folder afterwards.
''' </summary>
Public Class DeviceJobTests
    Implements IDisposable

    ''' <summary>
    ''' The Guid keeps the folders of separate instances apart.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "farm-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly UpdateFile As String = Path.Combine(Folder, "update.sql")

    ' A device folder holding farm.sdf with the stand-in schema; the update file lies beside it.
    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The connection strings name only "\farm.sdf". The tests expect that file to be found in
        ' the folder this variable names.
        Environment.SetEnvironmentVariable("DESKTOPSQLCE_DEVICE", Folder)
        ' The empty file exists before the schema runs, since opening a missing database fails, as
        ' MissingDatabase_AndNoDevice shows.
        File.WriteAllBytes(Path.Combine(Folder, "farm.sdf"), New Byte() {})
        ' farm.sql is read from the working directory and split at every ';', and each piece runs
        ' as one statement.
        Device(File.ReadAllText("farm.sql").Split(";"c))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Runs the statements in order on one connection. A statement starting with lowercase "select"
    ''' goes through ExecuteReader and any other through ExecuteNonQuery, so only the last select's
    ''' reader is returned, or Nothing if there was none.
    ''' </summary>
    Private Function Device(ByVal Statements As String()) As SqlCeDataReader
        Dim Conn As New SqlCeConnection
        Conn.ConnectionString = "Data source=\farm.sdf"
        Conn.Open()
        Dim Command As New SqlCeCommand
        Command.Connection = Conn
        Dim Reader As SqlCeDataReader = Nothing
        For Each Statement As String In Statements
            Command.CommandText = Statement
            If Statement.StartsWith("select") Then Reader = Command.ExecuteReader() Else Command.ExecuteNonQuery()
        Next
        Conn.Close()
        Return Reader
    End Function

    ''' <summary>
    ''' Read must move to the single result row before its "n" column can be taken.
    ''' </summary>
    Private Function Count(ByVal Table As String) As Long
        Dim Reader As SqlCeDataReader = Device({"select count(*) as n from " & Table})
        Reader.Read()
        Return CLng(Reader.Item("n"))
    End Function

    ''' <summary>
    ''' Deserializes one of the XML files that UppdatePDA writes into the device folder.
    ''' </summary>
    Private Function ReadXml(Of T)(ByVal Name As String) As T
        Using Stream As New FileStream(Path.Combine(Folder, Name), FileMode.Open)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(Stream), T)
        End Using
    End Function

    <Fact>
    Public Sub CheckPDAConnection_AnswersOK()
        Assert.Equal("Anslutning OK", New ClassLibrary1.ManagedClass().CheckPDAConnection("\farm.sdf"))
    End Sub

    <Fact>
    Public Sub UppdatePDA_RunsTheFile_AndWritesWhatTheDeviceHolds()
        ' Seeds indakt with a row the update should not keep and puts one row in each of four imp
        ' tables. impink, impsinsj and the measurement table stay empty.
        Device({"insert into indakt (id, txt) values (9, 'old')",
                "insert into impkalvn values ('SE-1', '2026-03-01', 2, 5, 17, 0, 1, 'Rosa', 4)",
                "insert into imputg values ('SE-2', '2026-02-01', 3, 1, 2, NULL, 55)",
                "insert into impinsbet values ('SE-3', '2026-01-10', 7, 'NRF', '12', 88, 'SE-4', 3, 41, '2026-01-11', '2004-12-31', 1, 2, 3, 501)",
                "insert into implsb values ('SE-5', '2026-01-01', 'D1', 'L1', 5, 3, 2, '2026-01-02', '2026-01-08', 'Vet', 'Beh', '10ml')"})
        File.WriteAllLines(UpdateFile, {"insert into indakt (id, txt) values (1, 'ett')", "insert into indbeh (id, txt) values (2, 'två')"})

        Dim Report As String = New ClassLibrary1.ManagedClass().UppdatePDA(UpdateFile, "\farm.sdf", "")

        ' The report is ';'-separated. A status comes first, then one count per imp table in a
        ' fixed order, and each part ends with ';'.
        Assert.Equal("Inga fel vid uppdatering av handdatorn;1 kalvningar lästa i handdatorn;1 utgångshändelser lästa i handdatorn;" &
                     "0 inköpta djur lästa i handdatorn;1 ins/bethändelser lästa i handdatorn;0 sin/sjukhändelser lästa i handdatorn;" &
                     "0 mätningar lästa i handdatorn;1 behandlingar lästa i handdatorn;", Report)
        ' Only the file's row is left in indakt; the seeded 'old' row is gone.
        Dim Reader As SqlCeDataReader = Device({"select txt from indakt"})
        Assert.True(Reader.Read())
        Assert.Equal("ett", Reader.Item("txt"))
        Assert.False(Reader.Read())
        Assert.Equal(1, Count("indbeh"))
        ' Each imp table that was read whole is emptied after its XML is written.
        Assert.Equal(0, Count("impkalvn") + Count("imputg") + Count("impinsbet") + Count("implsb"))

        Dim Kalv As ClassLibrary1.Kalv = ReadXml(Of ClassLibrary1.Kalvningar)("impkalvn.xml").KalvLista.Single()
        Assert.Equal({"SE-1", "Rosa"}, {Kalv.mSeId, Kalv.Namn})
        Assert.Equal(New Date(2026, 3, 1), Kalv.DaKalvda)
        Assert.Equal({2, 5, 17, 0, 1, 4}, {Kalv.kIdKoen, Kalv.kIdOnr, Kalv.kIdLopnr, Kalv.kdfloss, Kalv.kdanv, Kalv.kdras})
        Dim Utg As ClassLibrary1.UtKo = ReadXml(Of ClassLibrary1.Utgang)("imputg.xml").Utgangna.Single()
        Assert.Equal({3, 1, 2, 0, 55}, {Utg.KdHaendTyp, Utg.KdUtg, Utg.KdB1, Utg.KdB2, Utg.Mottagare})
        Dim Ins As ClassLibrary1.InsKo = ReadXml(Of ClassLibrary1.InsBet)("impinsbet.xml").Seminerade.Single()
        Assert.Equal("NRF-12", Ins.BullSemId)
        Assert.Equal(New Date(2026, 1, 11), Ins.DaBetPStart)
        Assert.Equal(Date.MinValue, Ins.DaBetPSlut)
        Dim Lsb As ClassLibrary1.BehandlKo = ReadXml(Of ClassLibrary1.TreatedCows)("implsb.xml").BehandlKor.Single()
        Assert.Equal({"D1", "L1", "Vet", "Beh", "10ml"}, {Lsb.DiagKod, Lsb.Lakkod, Lsb.BeVet, Lsb.BeBehPers, Lsb.IdDos})
        Assert.Equal(New Date(2026, 1, 8), Lsb.FoKarDag)
        ' impink.xml is written even though its table held no rows.
        Assert.Empty(ReadXml(Of ClassLibrary1.Inkop)("impink.xml").Inkopta)
    End Sub

    <Fact>
    Public Sub UppdatePDA_ReportsABadLine_AndABadRow()
        ' Two rows, the first with a NULL KdHaendTyp, so one row fails and one is read.
        Device({"insert into impsinsj values ('SE-6', '2026-01-01', NULL, 4)",
                "insert into impsinsj values ('SE-7', '2026-01-02', 5, 4)"})
        ' The first line fails and the second succeeds, which shows that a bad line does not stop
        ' the rest.
        File.WriteAllLines(UpdateFile, {"insert into nosuchtable values (1)", "insert into indakt (id, txt) values (1, 'ett')"})

        Dim Report As String = New ClassLibrary1.ManagedClass().UppdatePDA(UpdateFile, "\farm.sdf", "")

        ' The failing line's error text follows "Fel vid uppdatering:", yet indakt still gets the
        ' second line's row.
        Assert.StartsWith("Fel vid uppdatering:no such table: nosuchtable;", Report)
        Assert.Equal(1, Count("indakt"))
        Assert.Contains(";FEL", Report)
        Assert.Contains(";1 sin/sjukhändelser lästa i handdatorn;", Report)
        Assert.Equal("SE-7", ReadXml(Of ClassLibrary1.SInSjk)("impsinsj.xml").Sinlagda.Single().SeId)
        ' The rows of a table that was not read whole stay on the device.
        Assert.Equal(2, Count("impsinsj"))
    End Sub

    <Fact>
    Public Sub UppdatePDA_WithAnEmptyFile()
        ' An empty update file gives its own message, and the per-table counts still follow it.
        File.WriteAllText(UpdateFile, "")
        Assert.StartsWith("Fel vid uppdatering. Lyckades ej hitta poster att uppdatera;0 kalvningar",
                          New ClassLibrary1.ManagedClass().UppdatePDA(UpdateFile, "\farm.sdf", ""))
    End Sub

    <Fact>
    Public Sub MissingDatabase_AndNoDevice()
        File.WriteAllText(UpdateFile, "")
        Dim Farm As New ClassLibrary1.ManagedClass()
        ' The database error is prefixed with FEL. UppdatePDA adds only ';' after it and gives no
        ' counts.
        Assert.Equal("FELThe database file cannot be found. [ File name = \none.sdf ]", Farm.CheckPDAConnection("\none.sdf"))
        Assert.Equal("FELThe database file cannot be found. [ File name = \none.sdf ];", Farm.UppdatePDA(UpdateFile, "\none.sdf", ""))

        ' With no device folder set, both jobs report that the device is not connected instead of
        ' a database error.
        Environment.SetEnvironmentVariable("DESKTOPSQLCE_DEVICE", Nothing)
        Assert.Equal("Handdatorn verkar inte vara ansluten!", Farm.CheckPDAConnection("\farm.sdf"))
        Assert.Equal("Handdatorn verkar inte vara ansluten!;", Farm.UppdatePDA(UpdateFile, "\farm.sdf", ""))
    End Sub
End Class
