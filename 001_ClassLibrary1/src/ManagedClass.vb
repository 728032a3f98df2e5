Imports System.IO
Imports System.Text
Imports Dallerex.DesktopSqlCe
Imports System.Xml.Serialization

''' <summary>
''' Exposed to COM through the ComClass attribute. Each public function reports its outcome as a
''' message string instead of throwing: UppdatePDA and CheckPDAConnection work against a SQL CE
''' database given by path, while SendData and FetchData call a web service and mirror its answer
''' into files.
''' </summary>
<ComClass()> Public Class ManagedClass
    ''' <summary>
    ''' Opens the database at MyPath, empties the five ind* tables, runs every line of Myfile as a
    ''' SQL statement, then exports seven imp* tables to XML files beside Myfile. Each imp* table is
    ''' emptied only when its export returned True. The result is all collected messages, each
    ''' ending with ';', so the caller can split on that character.
    ''' </summary>
    Function UppdatePDA(ByVal Myfile As String, ByVal MyPath As String, ByVal MyBes As String) As String
        ' Collects every message in call order. Its length is also tested after the replay loop to
        ' decide whether the no-error message is added.
        Dim MyRet As New System.Text.StringBuilder
        'Skapa objektet för sql-serverkopplingen
        Dim name As String = "Lars Exempelsson"
        Dim company As String = "YOUR-LICENSE-KEY"
        Dim license As License = New License(name, company)
        Dim PDAConn As New SqlCeConnection
        PDAConn.License = license
        ' The path is appended directly after "Data source=", so MyPath must be the complete
        ' database path as the connection expects it.
        PDAConn.ConnectionString = "Data source=" & MyPath
        ' Starts as False, so the loop below ends only when ReadLine returns Nothing.
        Dim EndOfFile As Boolean
        Dim Readline As String
        Dim PDASqlCommand As New SqlCeCommand
        Dim MyReader As StreamReader


        Try
            ' If Open fails, control jumps to the outer Catch. A message containing "RAPI" is
            ' reported there as the handheld not being connected, and nothing is cleared, replayed
            ' or exported.
            PDAConn.Open()
            ' The ind* tables are emptied before the file is replayed, so afterwards they hold
            ' only what the file inserts. EmptyPDATable rethrows, so a failed delete skips the
            ' replay and every export.
            EmptyPDATable("indakt", PDAConn)
            EmptyPDATable("indhaend", PDAConn)
            EmptyPDATable("indpmfod", PDAConn)
            EmptyPDATable("indbeh", PDAConn)
            EmptyPDATable("indsjukd", PDAConn)
            ' Encoding.Default is the system ANSI code page, so the file is decoded with that page
            ' and not as UTF-8.
            MyReader = New StreamReader(Myfile, System.Text.Encoding.Default)


            ' An empty file only adds this message. The loop still runs once, gets Nothing from
            ' ReadLine and stops. Because MyRet is then non-empty, the no-error message below is
            ' not added.
            If MyReader.EndOfStream Then
                MyRet.Append("Fel vid uppdatering. Lyckades ej hitta poster att uppdatera;")
            End If
            While Not EndOfFile
                ' The Try is per line: a failing statement appends its error and the loop moves on
                ' to the next line. Each physical line is executed as one complete statement.
                Try
                    Readline = MyReader.ReadLine
                    If Readline Is Nothing Then
                        EndOfFile = True
                    Else
                        ' The same command object is reused for every line, and only CommandText
                        ' changes between executions.
                        PDASqlCommand.Connection = PDAConn
                        PDASqlCommand.CommandText = Readline
                        PDASqlCommand.CommandType = CommandType.Text
                        PDASqlCommand.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    MyRet.Append("Fel vid uppdatering:" & ex.Message & ";")
                End Try
            End While
            ' The no-error message is added only if neither the empty-file message nor any line
            ' error was appended during the replay.
            If MyRet.Length = 0 Then
                MyRet.Append("Inga fel vid uppdatering av handdatorn;")
            End If

            ' The XML exports go into the directory that holds the input file, not into the
            ' database's location.
            Dim currentFileSubPath As String = Path.GetDirectoryName(Myfile)

            'Hämta data från pda
            Dim KalvOK As Boolean = FetchKalvningar(PDAConn, currentFileSubPath, MyRet)
            ' Every Fetch call runs whether or not earlier ones failed. Each appends its own count
            ' or error messages, so their order in MyRet follows this call order.
            Dim UtgOK As Boolean = FetchUtgang(PDAConn, currentFileSubPath, MyRet)
            Dim InkOK As Boolean = FetchInkop(PDAConn, currentFileSubPath, MyRet)
            Dim InsBetOK As Boolean = FetchInsBet(PDAConn, currentFileSubPath, MyRet)
            Dim SinSjOK As Boolean = FetchSinSj(PDAConn, currentFileSubPath, MyRet)
            Dim BromfOK As Boolean = FetchBromf(PDAConn, currentFileSubPath, MyRet)
            Dim LsbOK As Boolean = FetchLsb(PDAConn, currentFileSubPath, MyRet)
            ' An imp* table is cleared only when its export had no row or write failure. Rows that
            ' failed to map therefore stay on the device for the next run. For example, one bad
            ' impink row makes FetchInkop return False: impink.xml is still written with the other
            ' rows, but impink is kept.
            If KalvOK Then EmptyPDATable("impkalvn", PDAConn)
            If UtgOK Then EmptyPDATable("imputg", PDAConn)
            If InkOK Then EmptyPDATable("impink", PDAConn)
            If InsBetOK Then EmptyPDATable("impinsbet", PDAConn)
            If SinSjOK Then EmptyPDATable("impsinsj", PDAConn)
            If BromfOK Then EmptyPDATable("impbrfobpl", PDAConn)
            If LsbOK Then EmptyPDATable("implsb", PDAConn)
        Catch exp As Exception
            ' InStr returns the 1-based position of the match or 0. VB converts a non-zero
            ' position to True.
            If InStr(exp.Message, "RAPI") Then
                MyRet.Append("Handdatorn verkar inte vara ansluten!;")
            Else
                MyRet.Append("FEL" & exp.Message & ";")
            End If
        Finally
            ' MyReader stays Nothing if the failure came before the file was opened, hence the
            ' check. The connection is closed only when it is actually open.
            If MyReader IsNot Nothing Then MyReader.Close()
            If PDAConn.State = ConnectionState.Open Then
                PDAConn.Close()
            End If
        End Try
        Return MyRet.ToString
    End Function

    ''' <summary>
    ''' Deletes every row of the named table. The name is concatenated into the SQL, so callers pass
    ''' only fixed table names. On success it returns True. A failure is rethrown to the caller, so
    ''' this function never returns False.
    ''' </summary>
    Private Function EmptyPDATable(ByVal TableName As String, ByVal PDAConn As SqlCeConnection) As Boolean
        'Utför delete-sats mot angiven tabell
        Dim MyOK As Boolean = False
        Dim PDASqlCommand As New SqlCeCommand
        Try
            PDASqlCommand.Connection = PDAConn
            PDASqlCommand.CommandText = "delete from " & TableName
            PDASqlCommand.CommandType = CommandType.Text
            PDASqlCommand.ExecuteNonQuery()
            MyOK = True
        Catch exp As Exception
            Throw
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Opens and immediately closes a connection with the same license and connection string as
    ''' UppdatePDA. It returns a single status message without the trailing ';' used elsewhere.
    ''' </summary>
    Function CheckPDAConnection(ByVal MyPath As String) As String
        'Testar att det finns anslutning till handdatorn
        Dim PDAResponse As String
        Dim name As String = "Lars Exempelsson"
        Dim company As String = "YOUR-LICENSE-KEY"
        Dim license As License = New License(name, company)
        Dim PDAConn As New SqlCeConnection
        PDAConn.License = license
        PDAConn.ConnectionString = "Data source=" & MyPath
        Try
            PDAConn.Open()
            If PDAConn.State = ConnectionState.Open Then
                PDAResponse = "Anslutning OK"
            Else
                PDAResponse = "Kan ej öppna anslutning"
            End If
        Catch exp As Exception
            If InStr(exp.Message, "RAPI") Then
                PDAResponse = "Handdatorn verkar inte vara ansluten!"
            Else
                PDAResponse = "FEL" & exp.Message
            End If
        Finally
            If PDAConn.State = ConnectionState.Open Then
                PDAConn.Close()
            End If
        End Try
        Return PDAResponse
    End Function


    ''' <summary>
    ''' Reads all impkalvn rows and maps each to a Kalv in a Kalvningar list. The list is serialized
    ''' to impkalvn.xml in Mypath and the row count is appended to ResStr. It returns True only if
    ''' the select, every row and the file write succeeded. The other Fetch methods follow the same
    ''' pattern with their own tables, types and files.
    ''' </summary>
    Private Function FetchKalvningar(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta kalvningar från handdatorn
        'skriver filen impkalvn.xml
        Dim PDASqlCommand As New SqlCeCommand
        ' Counts only rows that were added, so the reported number excludes rows that failed to
        ' map.
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim Rader As SqlCeDataReader
        ' Here a failing select appends its error and returns False without writing any file. In
        ' the other Fetch methods the select is outside any Try, so the exception reaches
        ' UppdatePDA's outer Catch and skips the remaining exports and clears.
        Try
            PDASqlCommand.Connection = PDAConn
            PDASqlCommand.CommandText = "select * from impkalvn"
            PDASqlCommand.CommandType = CommandType.Text
            Rader = PDASqlCommand.ExecuteReader
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            Return False
        End Try
        'Hämtar namn och serienummer
        Dim Kalvningar As New ClassLibrary1.Kalvningar
        While Rader.Read
            ' Each row gets a new object. A row that throws during mapping never reaches Add, so
            ' the list holds only complete rows.
            Dim NyKalv As New Kalv
            Try

                ' idfodid and dahand are cast without a DBNull check, so a null in either throws
                ' and the row is reported and skipped.
                NyKalv.mSeId = CType(Rader.Item("idfodid"), String)
                NyKalv.DaKalvda = CType(Rader.Item("dahand"), Date)
                ' IsNumeric is False for DBNull and for non-numeric text. In either case the
                ' property keeps its default value instead of throwing.
                If (IsNumeric(Rader.Item("KDKOENKALV"))) Then NyKalv.kIdKoen = CType(Rader.Item("KDKOENKALV"), Integer)
                If (IsNumeric(Rader.Item("IDONRKALV"))) Then NyKalv.kIdOnr = CType(Rader.Item("IDONRKALV"), Integer)
                If (IsNumeric(Rader.Item("IDLOPNRKLV"))) Then NyKalv.kIdLopnr = CType(Rader.Item("IDLOPNRKLV"), Integer)
                If (IsNumeric(Rader.Item("KDFLOSS"))) Then NyKalv.kdfloss = CType(Rader.Item("KDFLOSS"), Integer)
                If (IsNumeric(Rader.Item("KDANVKALV"))) Then NyKalv.kdanv = CType(Rader.Item("KDANVKALV"), Integer)
                If (IsDBNull(Rader.Item("BENAMNKALV")) = False) Then NyKalv.Namn = CType(Rader.Item("BENAMNKALV"), String)
                If (IsNumeric(Rader.Item("RAS"))) Then NyKalv.kdras = CType(Rader.Item("RAS"), Integer)

                Kalvningar.KalvLista.Add(NyKalv)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            ' XmlSerializer is built from the runtime type of the list. FileMode.Create overwrites
            ' an existing file. An empty table still produces a file with an empty list and a "0
            ' ..." message.
            Dim Serializer As New XmlSerializer(Kalvningar.GetType())
            Dim myStream As New FileStream(Mypath & "\impkalvn.xml", FileMode.Create)
            Serializer.Serialize(myStream, Kalvningar)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " kalvningar lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern as FetchKalvningar for impink into impink.xml. Here the dates are optional, but
    ''' kdkoen is cast unguarded, so a null or non-numeric kdkoen makes that row fail.
    ''' </summary>
    Private Function FetchInkop(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta inköp från handdatorn
        'skriver filen impink.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from impink"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim Inkoptade As New ClassLibrary1.Inkop
        While Rader.Read
            Dim NyInkop As New InKo

            Try
                NyInkop.SeId = CType(Rader.Item("idfodid"), String)
                ' And evaluates both operands. IsDate is also False for DBNull, so a missing or
                ' non-date value leaves DaInkop unset.
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NyInkop.DaInkop = CType(Rader.Item("dahand"), Date)
                If (IsDBNull(Rader.Item("dafod")) = False) And (IsDate(Rader.Item("dafod"))) Then NyInkop.DaFoed = CType(Rader.Item("dafod"), Date)
                NyInkop.IdKoen = CType(Rader.Item("kdkoen"), Integer)
                If (IsNumeric(Rader.Item("idlopnr"))) Then NyInkop.IdLopnr = CType(Rader.Item("idlopnr"), Integer)
                If (IsNumeric(Rader.Item("idkontsiff"))) Then NyInkop.IdKsiffra = CType(Rader.Item("idkontsiff"), Integer)
                If (IsNumeric(Rader.Item("kdras"))) Then NyInkop.kdras = CType(Rader.Item("kdras"), Integer)
                If (IsDBNull(Rader.Item("benamn")) = False) Then NyInkop.Namn = CType(Rader.Item("benamn"), String)
                If (IsNumeric(Rader.Item("laktnr"))) Then NyInkop.laktnr = CType(Rader.Item("laktnr"), Integer)
                If (IsNumeric(Rader.Item("seljsenr"))) Then NyInkop.Seljare = CType(Rader.Item("seljsenr"), Integer)

                Inkoptade.Inkopta.Add(NyInkop)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(Inkoptade.GetType())
            Dim myStream As New FileStream(Mypath & "\impink.xml", FileMode.Create)
            Serializer.Serialize(myStream, Inkoptade)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " inköpta djur lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern for imputg into imputg.xml. Only idfodid is required, and every other column is
    ''' guarded and left at its default when missing.
    ''' </summary>
    Private Function FetchUtgang(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta utgångshändelser från handdatorn
        'skriver filen imputg.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from imputg"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim Utgangna As New ClassLibrary1.Utgang
        While Rader.Read
            Dim NyUtgang As New UtKo
            Try
                NyUtgang.SeId = CType(Rader.Item("idfodid"), String)
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NyUtgang.DaHaend = CType(Rader.Item("dahand"), Date)
                If (IsNumeric(Rader.Item("kdhaendtyp"))) Then NyUtgang.KdHaendTyp = CType(Rader.Item("kdhaendtyp"), Integer)
                If (IsNumeric(Rader.Item("kdutgh"))) Then NyUtgang.KdUtg = CType(Rader.Item("kdutgh"), Integer)
                If (IsNumeric(Rader.Item("kdutgb1"))) Then NyUtgang.KdB1 = CType(Rader.Item("kdutgb1"), Integer)
                If (IsNumeric(Rader.Item("kdutgb2"))) Then NyUtgang.KdB2 = CType(Rader.Item("kdutgb2"), Integer)
                If (IsNumeric(Rader.Item("kopsenr"))) Then NyUtgang.Mottagare = CType(Rader.Item("kopsenr"), Integer)

                Utgangna.Utgangna.Add(NyUtgang)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(Utgangna.GetType())
            Dim myStream As New FileStream(Mypath & "\imputg.xml", FileMode.Create)
            Serializer.Serialize(myStream, Utgangna)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " utgångshändelser lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern for impinsbet into impinsbet.xml. idfodid and kdhandtyp are required, and the
    ''' rest are optional.
    ''' </summary>
    Private Function FetchInsBet(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta Insem/bet från handdatorn
        'skriver filen impinsbet.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from impinsbet"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim Seminerades As New InsBet
        While Rader.Read
            Dim NySeminade As New InsKo
            Try
                NySeminade.SeId = CType(Rader.Item("idfodid"), String)
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NySeminade.DaHaend = CType(Rader.Item("dahand"), Date)
                NySeminade.KdHaendTyp = CType(Rader.Item("kdhandtyp"), Integer)
                ' The id joins fadsemid, a hyphen and kodnr. For example, 123 and 4 give "123-4".
                ' Only fadsemid is checked for DBNull.
                If (IsDBNull(Rader.Item("fadsemid")) = False) Then NySeminade.BullSemId = CType(Rader.Item("fadsemid") & "-" & Rader.Item("kodnr"), String)
                If (IsNumeric(Rader.Item("faddfopnr"))) Then NySeminade.BullDFOPNr = CType(Rader.Item("faddfopnr"), Integer)
                If (IsDBNull(Rader.Item("idfodidfad")) = False) Then NySeminade.BullSeId = CType(Rader.Item("idfodidfad"), String)
                If (IsNumeric(Rader.Item("bullkdras"))) Then NySeminade.BullKdRas = CType(Rader.Item("bullkdras"), Integer)
                If (IsNumeric(Rader.Item("fadstmbnr"))) Then NySeminade.BullStambNr = CType(Rader.Item("fadstmbnr"), Integer)
                If (IsDBNull(Rader.Item("dainsbet")) = False) And (IsDate(Rader.Item("dainsbet"))) Then
                    ' Only dates strictly after 2005-01-01 are kept. Both 2004-12-31 and
                    ' 2005-01-01 itself leave DaBetPStart at its default, and the same rule
                    ' applies to DaBetPSlut below.
                    If CType(Rader.Item("dainsbet"), Date) > CDate("2005-01-01") Then
                        NySeminade.DaBetPStart = CType(Rader.Item("dainsbet"), Date)
                    End If
                End If
                If (IsDBNull(Rader.Item("dabetpsl")) = False) And (IsDate(Rader.Item("dabetpsl"))) Then
                    If CType(Rader.Item("dabetpsl"), Date) > CDate("2005-01-01") Then
                        NySeminade.DaBetPSlut = CType(Rader.Item("dabetpsl"), Date)
                    End If
                End If
                If (IsNumeric(Rader.Item("kdbrunst"))) Then NySeminade.KdBrunst = CType(Rader.Item("kdbrunst"), Integer)
                If (IsNumeric(Rader.Item("kdfirstdate"))) Then NySeminade.KdFirstDate = CType(Rader.Item("kdfirstdate"), Integer)
                If (IsNumeric(Rader.Item("kddrstat"))) Then NySeminade.KdDrStat = CType(Rader.Item("kddrstat"), Integer)
                'Inseminerarens tjänstemannanummer
                If (IsNumeric(Rader.Item("betjm"))) Then NySeminade.Tjm = CType(Rader.Item("betjm"), Integer)
                Seminerades.Seminerade.Add(NySeminade)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(Seminerades.GetType())
            Dim myStream As New FileStream(Mypath & "\impinsbet.xml", FileMode.Create)
            Serializer.Serialize(myStream, Seminerades)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " ins/bethändelser lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern for impsinsj into impsinsj.xml. idfodid and kdhaendtyp are required, while
    ''' dahand and kddiagn are optional.
    ''' </summary>
    Private Function FetchSinSj(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta Sjukdomar/sjukdomar från handdatorn
        'skriver filen impsinsj.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from impsinsj"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim Sinlagda As New SInSjk
        While Rader.Read
            Dim NySinlagd As New SinKo
            Try
                NySinlagd.SeId = CType(Rader.Item("idfodid"), String)
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NySinlagd.DaHaend = CType(Rader.Item("dahand"), Date)
                NySinlagd.KdHaendTyp = CType(Rader.Item("kdhaendtyp"), Integer)
                If (IsNumeric(Rader.Item("kddiagn"))) Then NySinlagd.KdDiagn = CType(Rader.Item("kddiagn"), Integer)
                Sinlagda.Sinlagda.Add(NySinlagd)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(Sinlagda.GetType())
            Dim myStream As New FileStream(Mypath & "\impsinsj.xml", FileMode.Create)
            Serializer.Serialize(myStream, Sinlagda)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " sin/sjukhändelser lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern for impbrfobpl into impbrfobpl.xml. Only idfodid is required.
    ''' </summary>
    Private Function FetchBromf(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta bromf från handdatorn
        'skriver filen impbrfobpl.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from impbrfobpl"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim Bromfanda As New MeasuredCows
        While Rader.Read
            Dim NyBromf As New BromfKo
            Try
                NyBromf.SeId = CType(Rader.Item("idfodid"), String)
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NyBromf.DaHaend = CType(Rader.Item("dahand"), Date)
                If (IsNumeric(Rader.Item("kdbromf"))) Then NyBromf.KdBromf = CType(Rader.Item("kdbromf"), Integer)
                ' CType to Integer rounds a fractional value to the nearest whole number, with
                ' halves going to the even one. For example, 12.5 becomes 12 and 13.5 becomes 14.
                If (IsNumeric(Rader.Item("brcmkg"))) Then NyBromf.Vibromf = CType(Rader.Item("brcmkg"), Integer)

                Bromfanda.BromfKor.Add(NyBromf)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(Bromfanda.GetType())
            Dim myStream As New FileStream(Mypath & "\impbrfobpl.xml", FileMode.Create)
            Serializer.Serialize(myStream, Bromfanda)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " mätningar lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Same pattern for implsb into implsb.xml. Only idfodid is required. Text columns are checked
    ''' for DBNull only, while date columns must also pass IsDate.
    ''' </summary>
    Private Function FetchLsb(ByRef PDAConn As SqlCeConnection, ByVal Mypath As String, ByVal ResStr As StringBuilder) As Boolean
        'Hämta LSB från handdatorn
        'skriver filen implsb.xml
        Dim RecCount As Integer = 0
        Dim MyOK As Boolean = True
        Dim PDASqlCommand As New SqlCeCommand

        PDASqlCommand.Connection = PDAConn
        PDASqlCommand.CommandText = "select * from implsb"
        PDASqlCommand.CommandType = CommandType.Text
        Dim Rader As SqlCeDataReader = PDASqlCommand.ExecuteReader
        Dim LsbKor As New TreatedCows
        While Rader.Read
            Dim NyLsb As New BehandlKo
            Try
                NyLsb.SeId = CType(Rader.Item("idfodid"), String)
                If (IsDBNull(Rader.Item("dahand")) = False) And (IsDate(Rader.Item("dahand"))) Then NyLsb.DaHaend = CType(Rader.Item("dahand"), Date)
                If (IsDBNull(Rader.Item("iddiagkod")) = False) Then NyLsb.DiagKod = CType(Rader.Item("iddiagkod"), String)
                If (IsDBNull(Rader.Item("idlakkod")) = False) Then NyLsb.Lakkod = CType(Rader.Item("idlakkod"), String)
                If (IsNumeric(Rader.Item("idkarensk"))) Then NyLsb.KarKott = CType(Rader.Item("idkarensk"), Integer)
                If (IsNumeric(Rader.Item("idkarensm"))) Then NyLsb.KarMlk = CType(Rader.Item("idkarensm"), Integer)
                If (IsNumeric(Rader.Item("antbedagar"))) Then NyLsb.AnBeDag = CType(Rader.Item("antbedagar"), Integer)
                If (IsDBNull(Rader.Item("karenssdag")) = False) And (IsDate(Rader.Item("karenssdag"))) Then NyLsb.SiKarDag = CType(Rader.Item("karenssdag"), Date)
                If (IsDBNull(Rader.Item("karensfdag")) = False) And (IsDate(Rader.Item("karensfdag"))) Then NyLsb.FoKarDag = CType(Rader.Item("karensfdag"), Date)
                If (IsDBNull(Rader.Item("namnvet")) = False) Then NyLsb.BeVet = CType(Rader.Item("namnvet"), String)
                If (IsDBNull(Rader.Item("namnbeh")) = False) Then NyLsb.BeBehPers = CType(Rader.Item("namnbeh"), String)
                If (IsDBNull(Rader.Item("iddos")) = False) Then NyLsb.IdDos = CType(Rader.Item("iddos"), String)

                LsbKor.BehandlKor.Add(NyLsb)
                RecCount += 1
            Catch exp As Exception
                ResStr.Append("FEL" & exp.Message & ";")
                MyOK = False
            End Try
        End While

        Try
            Dim Serializer As New XmlSerializer(LsbKor.GetType())
            Dim myStream As New FileStream(Mypath & "\implsb.xml", FileMode.Create)
            Serializer.Serialize(myStream, LsbKor)
            myStream.Close()
            ResStr.Append(RecCount.ToString & " behandlingar lästa i handdatorn;")
        Catch exp As Exception
            ResStr.Append("FEL" & exp.Message & ";")
            MyOK = False
        End Try
        Return MyOK
    End Function

    ''' <summary>
    ''' Reads SendFileName in full and sends it to the service's badbwebstp004 under the fixed names
    ''' "pcinvit.dat" and "baweb.ret". It then asks the service for its error text. If that text is
    ''' empty, it fetches the return text instead. Whichever text wins is saved as baweb.ret or
    ''' baweb.err beside SendFileName and also returned.
    ''' </summary>
    Function SendData(ByVal Userid As String, ByVal PassWord As String, ByVal SendFileName As String, ByVal Outfile As String, ByVal FunkNr As Integer) As String
        'Tar fram listor över icke anmälda djur
        Dim MyWS As New ClassLibrary1.se.ralvitra.dataservice.entreservice
        Dim MyRetStr As String = ""
        Dim MyErrStr As String = ""
        Dim InFile As String = ""
        ' Ends with a backslash so that file names can be appended directly.
        Dim FilePath As String = System.IO.Path.GetDirectoryName(SendFileName) & "\"
        'Ta bort ev gammal ret- och err-fil
        Try
            ' Removing old files first keeps a previous run's result from being taken as this
            ' run's. File.Delete does nothing for a missing file, and any other failure is
            ' ignored.
            System.IO.File.Delete(FilePath & "baweb.ret")
            System.IO.File.Delete(FilePath & "baweb.err")
        Catch exp As Exception
        End Try
        ' Uses StreamReader's default UTF-8 decoding with byte-order-mark detection, unlike the
        ' ANSI reading in UppdatePDA.
        Dim MyReader As New System.IO.StreamReader(SendFileName)
        InFile = MyReader.ReadToEnd
        MyReader.Close()
        ' The timeout is in milliseconds, so 300000 is five minutes. FetchData allows ten.
        MyWS.Timeout = 300000
        Try
            ' The return value of this call is replaced in both branches below, so SendData
            ' returns either GetBawebRet's text or the error text.
            MyRetStr = MyWS.badbwebstp004(Userid, PassWord, "pcinvit.dat", "baweb.ret", InFile, FunkNr)
        Catch exp As Exception
            MyErrStr = exp.Message
        End Try
        Try
            ' The error text is fetched only if the main call did not throw. FixWSMessage removes
            ' the service's "not found" texts, so a missing error file counts as no error.
            If MyErrStr = "" Then MyErrStr = FixWSMessage(MyWS.GetBawebErr(Userid, PassWord))
        Catch exp As Exception
            MyErrStr = exp.Message
        End Try
        If MyErrStr = "" Then
            'Inga fel, leta baweb.ret
            Try
                ' If fetching the return text throws, the exception message is used as the return
                ' text and is saved in baweb.ret.
                MyRetStr = MyWS.GetBawebRet(Userid, PassWord)
            Catch exp As Exception
                MyRetStr = exp.Message
            End Try
            SparaFil(FilePath & "baweb.ret", MyRetStr)
            Return MyRetStr
        Else
            'Fel returneras, leta baweb.err 
            SparaFil(FilePath & "baweb.err", MyErrStr)
            Return (MyErrStr)
        End If

    End Function


    ''' <summary>
    ''' Like SendData, but SendFile is sent as content directly and the InFile and Outfile names go
    ''' to the service. The main call's result is saved at once to SavePath &amp; Outfile. When
    ''' GetRetStr is False the else branch always runs, even without an error.
    ''' </summary>
    Function FetchData(ByVal Userid As String, ByVal PassWord As String,
                       ByVal SendFile As String, ByVal InFile As String, ByVal Outfile As String,
                       ByVal FunkNr As Integer, ByVal GetRetStr As Boolean, ByVal SavePath As String) As String
        'Kör uthämtningar med vxbox-tjänster
        Dim MyWS As New ClassLibrary1.se.ralvitra.dataservice.entreservice
        Dim MyRetStr As String = ""
        Dim MyErrStr As String = ""
        'Ta bort ev gammal ret- och err-fil
        Try
            ' SavePath is joined by plain concatenation, so it must already end with a directory
            ' separator.
            System.IO.File.Delete(SavePath & "baweb.ret")
            System.IO.File.Delete(SavePath & "baweb.err")
        Catch exp As Exception
        End Try
        Try
            MyWS.Timeout = 600000
            ' The save happens inside this Try, so a failed write is reported the same way as a
            ' failed service call.
            MyRetStr = MyWS.badbwebstp004(Userid, PassWord, InFile, Outfile, SendFile, FunkNr)
            'Spara ev senast filinlästa på subpath...
            SparaFil(SavePath & Outfile, MyRetStr)
        Catch exp As Exception
            MyErrStr = exp.Message
        End Try
        'Leta efter error...
        Try
            ' The error text is checked only if the call and the save both succeeded. An empty
            ' string after FixWSMessage means success.
            If MyErrStr = "" Then MyErrStr = FixWSMessage(MyWS.GetBawebErr(Userid, PassWord))
        Catch exp As Exception
            MyErrStr = exp.Message
        End Try
        ' With no error and GetRetStr False, the else branch writes an empty baweb.err and returns
        ' "". The caller must therefore treat "" as success, not as an error.
        If MyErrStr = "" And GetRetStr Then
            'Inga fel, leta senast filinlästa
            Try
                MyRetStr = MyWS.GetBawebRet(Userid, PassWord)
            Catch exp As Exception
                MyRetStr = exp.Message
            End Try
            'Spara ev senast filinlästa på subpath...
            SparaFil(SavePath & "baweb.ret", MyRetStr)
            Return MyRetStr
        Else
            'Fel returneras, leta baweb.err 
            SparaFil(SavePath & "baweb.err", MyErrStr)
            Return (MyErrStr)
        End If
    End Function

    ''' <summary>
    ''' Overwrites the file (append is False) using code page 1252, the Windows Western European
    ''' ANSI page.
    ''' </summary>
    Private Function SparaFil(ByVal filnamn As String, ByVal content As String) As Boolean
        Dim filewriter As New System.IO.StreamWriter(filnamn, False, System.Text.Encoding.GetEncoding(1252))
        filewriter.Write(content)
        filewriter.Close()
    End Function

    ''' <summary>
    ''' Removes both exact "not found" texts wherever they occur and keeps any other text. For
    ''' example, "Error - baweb.err saknas." becomes "". A Nothing input also yields "", because
    ''' StringBuilder treats a null string as empty.
    ''' </summary>
    Private Function FixWSMessage(ByVal Errormess As String) As String
        Dim ResString As New StringBuilder(Errormess)
        ResString.Replace("Error - baweb.err Not found", "")
        ResString.Replace("Error - baweb.err saknas.", "")
        Return ResString.ToString
    End Function

End Class
