Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Data.OleDb 'ado.net  must imported to use oledb


''' <summary>
''' The three GUID constants below are passed to ComClass, which exposes the public members and the
''' DBLogError event to COM clients under those fixed identities. Changing any of them gives the
''' class a new COM identity that existing registrations do not match.
''' </summary>
<ComClass(Main.ClassId, Main.InterfaceId, Main.EventsId)> _
Public Class Main   ' Gastrokasse Logging mit OLEDB

#Region "COM-GUIDs"
   Public Const ClassId As String = "0ddcdb9a-333a-4531-868f-98332db71b46"
   Public Const InterfaceId As String = "599dcc7d-4362-4bfe-a512-b1aece9bc5ea"
   Public Const EventsId As String = "0b78a75a-993e-4de9-a6d9-f0a76d9c86cc"
#End Region

#Region "Private Vars"
   ''' <summary>
   ''' Polls the command queue once per second. Start creates it and Stopp stops it, so Stopp relies
   ''' on Start having run first.
   ''' </summary>
   Private StartTimer As Timer
#End Region
#Region "Public Vars"
   Public qCommands As Queue = Queue.Synchronized(New Queue)   ' Gastrokasse, BackgroundWorker und Stopp greifen aus verschiedenen Threads zu
   ''' <summary>
   ''' Each call of a Log_ function adds one complete INSERT statement here for every parsed
   ''' command. bwSaveLogs_DoWork drains this queue later, inside a single transaction.
   ''' </summary>
   Public qSQL As Queue = Queue.Synchronized(New Queue)   ' hier landen die 3+ SQL-Cmds pro ausgewertetem Cmd
   ''' <summary>
   ''' A single worker is reused for every flush. Timer_Tick starts it only while it is idle,
   ''' because RunWorkerAsync on a busy BackgroundWorker throws InvalidOperationException.
   ''' </summary>
   Public bwSaveLogs As BackgroundWorker = Nothing
#End Region

   ''' <summary>
   ''' Must run before anything passed to SaveText can be written. It sets the shared paths,
   ''' prepares and checks the database, creates the worker and only then starts the timer, since
   ''' Timer_Tick reads bwSaveLogs. Any exception is only written through Protokoll, so the caller
   ''' is not told that startup failed.
   ''' </summary>
   Public Sub Start(ByVal strDataPath As String, ByVal strLogPath As String)
      Try
         ' --- Global Vars ---
         aBadWords = szBadWords.Split(",")
         DataPath = strDataPath
         LogPath = strLogPath

         Call DBInit()

         ' --- Datenbank Updaten ---
         Dim cDBUpdates As New clsDBUpdates
         ' The literal handed to clsDBUpdates.CheckDB is the schema level this class expects; the
         ' column lists in the Log_ functions are built against it.
         cDBUpdates.CheckDB("1.1.012")

         Call InitBWSaveLog()
         ' The Windows Forms timer raises Tick through the message loop of the thread that created
         ' it, so polling only happens while that thread pumps messages.
         StartTimer = New Timer
         With StartTimer
            ' With 1000 ms, a command queued by SaveText waits up to about one second before a
            ' worker run starts.
            .Interval = 1000
            AddHandler .Tick, AddressOf Timer_Tick
            .Start()
         End With
      Catch ex As Exception
         Call Protokoll("FiskalLog.Start: " & ex.ToString, True)
      End Try
   End Sub

   ''' <summary>
   ''' Shutdown order matters. The timer is stopped first so no new worker run begins, then a busy
   ''' worker gets one 250 ms grace period and a cancellation request. After that the database is
   ''' closed, the worker disposed and both queues emptied.
   ''' </summary>
   Public Sub Stopp()
      Try
         StartTimer.Stop()

         If bwSaveLogs.IsBusy Then
            System.Threading.Thread.Sleep(250)
            If bwSaveLogs.IsBusy Then
               Call Protokoll(Now & " : Backgroundworker arbeitet noch, aber er soll durch die Gastrokasse abgebrochen werden.")
            End If
            ' CancelAsync only sets CancellationPending; bwSaveLogs_DoWork never reads that flag,
            ' so a run in progress continues through its current pass over both queues.
            bwSaveLogs.CancelAsync()
         End If
         Call DB_Close()
         bwSaveLogs.Dispose()

         ' Commands and statements that have not been written yet are discarded here. If the
         ' worker is between Peek and Dequeue at that moment, its Dequeue finds an empty queue and
         ' it leaves through the InvalidOperationException branch.
         qCommands.Clear()
         qSQL.Clear()

         ' The .ldb file next to an Access database is the Jet lock file, kept while a connection
         ' holds the database open. Finding it after DB_Close is only logged, not treated as a
         ' failure.
         If IO.File.Exists(DataPath & "\PVGKFLog.ldb") Then
            Call Protokoll(Now & " :  " & DataPath & "\PVGKFLog.ldb existiert immer n o c h, auch  n a c h  dem  Trennen der Verbindung in .Stopp")
         End If

      Catch ex As Exception
         Call Protokoll("FiskalLog.Stopp: " & ex.ToString, True)
      End Try
   End Sub

   ''' <summary>
   ''' Accepts one raw command from any thread; the synchronized queue makes the enqueue
   ''' thread-safe. No parsing happens here, so a malformed command is only noticed later by the
   ''' worker. Parts separated by fTZ are: 0 Maschine, 1 PersonalID, 2 PersonalName, 3 GruppenKZ, 4
   ''' DetailKZ, 5 the record letter, 6 the IsSchulung flag, and 7 the payload, which is split again
   ''' by fTZD.
   ''' </summary>
   Public Sub SaveText(ByVal strText As String)
      qCommands.Enqueue(strText)
   End Sub

   ''' <summary>
   ''' Runs on the timer's thread and only starts the worker. All parsing and database work happens
   ''' in bwSaveLogs_DoWork.
   ''' </summary>
   Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
      Try
         ' Both conditions are needed: an empty queue would start a useless run, and a busy worker
         ' would throw on RunWorkerAsync. Because of this, statements left in qSQL alone never
         ' trigger a run.
         If (qCommands.Count > 0) AndAlso Not bwSaveLogs.IsBusy Then
            bwSaveLogs.RunWorkerAsync()
         End If

      Catch ex As Exception
         Call Protokoll("Timer_Tick : " & ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Turns an "A" command into one INSERT into Bewegungsdaten, choosing the column list and
   ''' payload layout by DetailKZ (part 4). Each branch starts the VALUES with IsSchulung,
   ''' GruppenKZ, DetailKZ and Aktion (payload 0). Numbers are concatenated unquoted, texts go
   ''' through DBText inside single quotes, amounts through DBZahl and flags through DBBool. The
   ''' function always returns nLoop, which stays 0.
   ''' </summary>
   Private Function Log_Bestellungen(ByVal strTextTeile As String())
      Dim nLoop As Short = 0
      Dim strSQLFelder As String = ""
      Dim strSQLWerte As String = ""
      ' MUST BE ADJUSTED TO THE TABLE "Bewegungsdaten"
      Dim sql10 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, Bu_OrderID, Menge,KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht"
      Dim sql11 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, Bu_OrderID, KundenNummer, StationID, StationName, Tisch, Gast, PLU, Gericht, VKDefault, VKPreis, GrundPreisAnpassung"
      Dim sql12 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Bu_OrderID, Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht, VKDefault, VKPreis, Steuersatz, Menge, MengeOrderID, Beilage, AHVerkauf, GrundPreisAnpassung, HappyHourPreis"
      ' Appended to sql12 only when the payload carries the two PDA fields. Because sql12 is
      ' local, the append never carries over to the next call.
      Dim sqlPDA As String = ", Bu_PDAID, Bu_PDAServer"

      Dim sql20 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, Gast, Bu_OrderID, PLU, VKDefault, VKPreis, HappyHourPreis, AHVerkauf, GrundPreisAnpassung"
      Dim sql21 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, Bu_OrderID, Menge,KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht, VKDefault, VKPreis, Steuersatz, St_ID"
      Dim sql22 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht, VKDefault, VKPreis, Steuersatz, Menge, Beilage, AHVerkauf, Bu_OrderID"
      Dim sql23 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, Bu_OrderID, Menge, PLU, Warengruppe, Gericht, VKDefault, VKPreis"
      Dim sql23b As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, Bu_OrderID, Menge, PLU, Warengruppe, Gericht, VKDefault, VKPreis"
      Dim sql24 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, Gast, Bu_NewPersonalID, bu_NewPersonalName, Bu_OrderID, Bu_BeilageZurOrderID"
      Dim sql25 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion,  Maschine, PersonalID, PersonalName, KundenNummer, StationID, StationName, Tisch, Bu_OrderID, Beilage"
      Try
         Dim sPlu As String()
         ' If a payload is shorter than the highest index a case reads, an
         ' IndexOutOfRangeException is thrown. The Catch below turns it into a DBLogError and a
         ' Protokoll entry, and nothing is queued for that command.
         sPlu = Split(strTextTeile(7), fTZD)
         Application.DoEvents()

         ' A DetailKZ not listed here leaves both strings empty, yet the Enqueue below still runs
         ' and queues a statement made only of the VALUES glue.
         Select Case strTextTeile(4)
            Case "21"
               strSQLFelder = sql10
               ' Sixteen columns and sixteen values. After the header fields, payload 1 feeds
               ' Bu_OrderID, 2 Menge, 3 KundenNummer, 4 StationID, and 5 to 9 feed StationName,
               ' Tisch, PLU, Warengruppe and Gericht, so at least 10 payload parts are needed.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', " & sPlu(4) & ", '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "'"
            Case "22"
               strSQLFelder = sql11
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', " & sPlu(3) & ", '" & DBText(sPlu(4)) & "', '" & DBText(sPlu(5)) & "', " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', " & DBZahl(sPlu(9)) & ", " & DBZahl(sPlu(10)) & ", '" & DBText(sPlu(11)) & "'"
            Case "30"
               ' Unlike the other cases, this layout takes Bu_OrderID from payload 1 and Maschine,
               ' PersonalID and PersonalName from payload 2 to 4 rather than from header parts 0
               ' to 2. The base statement has 24 columns and 24 values, so payload 0 to 20 must
               ' exist.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', " & sPlu(3) & ", '" & DBText(sPlu(4)) & "', '" & DBText(sPlu(5)) & "', " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', '" & DBText(sPlu(10)) & "', '" & DBText(sPlu(11)) & "', " & DBZahl(sPlu(12)) & ", " & DBZahl(sPlu(13)) & ", " & DBZahl(sPlu(14)) & ", " & sPlu(15) & ", " & sPlu(16) & ", '" & DBText(sPlu(17)) & "', " & CStr(DBBool(sPlu(18))) & ", '" & DBText(sPlu(19)) & "', " & CStr(DBBool(sPlu(20)))
               Call Protokoll("BUCHUNG einer BEILAGE ??? " & sPlu(0) & "    und Anzahl der Werte insgesamt = " & sPlu.Length)
               ' Aktion "B" adds the reference to the order the side dish belongs to, taken from
               ' payload 21.
               If sPlu(0) = "B" Then
                  sql12 &= ", Bu_BeilageZurOrderID"
                  strSQLWerte &= ", " & sPlu(21)
               End If
               ' Payload length decides the PDA fields. With 23 parts they come from 21 and 22;
               ' with 24 parts from 22 and 23, since 21 then holds the side-dish reference. A
               ' 22-part payload adds nothing. Example: Aktion "B" with 24 parts gives 27 columns,
               ' the base 24 plus Bu_BeilageZurOrderID = sPlu(21), Bu_PDAID = sPlu(22) and
               ' Bu_PDAServer = 'sPlu(23)'.
               If ((sPlu.Length = 24) Or (sPlu.Length = 23)) Then
                  sql12 &= sqlPDA
                  If sPlu.Length = 23 Then
                     strSQLWerte &= ", " & sPlu(21) & ", '" & DBText(sPlu(22)) & "'"
                     Call Protokoll("Anzahl Teile = 23 => " & strSQLWerte)
                  Else
                     strSQLWerte &= ", " & sPlu(22) & ", '" & DBText(sPlu(23)) & "'"
                     Call Protokoll("Anzahl Teile = 24 => " & strSQLWerte)
                  End If
               End If
               ' The column list is assigned only after the optional appends so that the extra
               ' columns are included.
               strSQLFelder = sql12
            Case "31"
               strSQLFelder = sql20
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', " & sPlu(5) & ", " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', " & DBZahl(sPlu(8)) & ", " & DBZahl(sPlu(9)) & ", " & CStr(DBBool(sPlu(10))) & ", " & CStr(DBBool(sPlu(11))) & ", '" & DBText(sPlu(12)) & "'"
            ' DetailKZ 32 and 33 share one layout; payload 13 goes unquoted into St_ID, so 14
            ' parts are needed.
            Case "32", "33"
               strSQLFelder = sql21
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', " & sPlu(4) & ", '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11)) & ", " & DBZahl(sPlu(12)) & ", " & sPlu(13)
            Case "34"
               strSQLFelder = sql22
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', " & DBZahl(sPlu(8)) & ", " & DBZahl(sPlu(9)) & ", " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11)) & ",' " & DBText(sPlu(12)) & "', " & CStr(DBBool(sPlu(13))) & ", " & sPlu(14)
            Case "35"
               strSQLFelder = sql23
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', " & sPlu(5) & ", " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11))
            Case "36"
               strSQLFelder = sql23b
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', " & sPlu(5) & ", " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11))
            Case "37"
               strSQLFelder = sql24
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', " & sPlu(5) & ", " & sPlu(6) & ", '" & DBText(sPlu(7)) & "', " & sPlu(8) & ", " & sPlu(9)
            Case "39"
               strSQLFelder = sql25
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "', " & sPlu(5) & ", '" & DBText(sPlu(6)) & "'"
         End Select
         ' Exactly one statement per command is queued; the trailing semicolon stays in the text
         ' later given to OleDbCommand.
         qSQL.Enqueue(strSQLFelder & ") VALUES (" & strSQLWerte & ");")

      Catch ex As Exception
         ' Severity 1 marks a failure while building a statement, whereas execution failures in
         ' the worker are raised with 0. The event fires on the worker thread.
         RaiseEvent DBLogError(" DBOpen: " & ex.Message, 1)
         Call Protokoll("Log_Bestellungen : " & ex.ToString)
      Finally
         ' Finally sets the result on both the normal and the exception path. Since the function
         ' has no As clause it returns Object, and bwSaveLogs_DoWork discards it.
         Log_Bestellungen = nLoop
      End Try

   End Function
   ''' <summary>
   ''' Builds one Bewegungsdaten INSERT per "R" command using the same header-plus-payload scheme as
   ''' Log_Bestellungen, with layouts for DetailKZ 40/45, 41/42, 46, 51 to 55 and 57.
   ''' </summary>
   Private Function Log_Rechnungen(ByVal strTextTeile As String())
      Dim nLoop As Short = 0
      Dim strSQLFelder As String = ""
      Dim strSQLWerte As String = ""
      Dim sql10 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, KundenNummer, StationID, StationName, Tisch, Re_ZahlArt , Re_KartenBetreiber, Re_KartenAufschlag, Re_RabattProzent, Re_CreditUse, Re_CreditSumme"
      Dim sql11 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, Re_ReDetailID, KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht, VKDefault, VKPreis, Steuersatz, Menge, Re_RabattProzent"
      Dim sql12 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, Re_ReDetailID, KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht, VKDefault, VKPreis, Steuersatz, Menge"
      Dim sql20 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, Re_ZahlArt"
      Dim sql30 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Ho_Art, Re_RechnungID, Ho_BID"
      Dim sql40 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, KundenNummer, StationName, Tisch"
      Dim sql50 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, Re_New_Or_OldRID"
      Dim sql51 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, Re_RechnungID, Re_AnzahlGaeste"
      Dim sql52 As String = "INSERT INTO Bewegungsdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, StationName, Tisch, Re_RechnungID, Re_TipBetrag"
      Dim sqlPDA As String = ", Bu_PDAID, Bu_PDAServer"
      Try
         Dim sPlu As String()
         sPlu = Split(strTextTeile(7), fTZD)
         Application.DoEvents()

         Select Case strTextTeile(4)
            Case "40", "45"
               strSQLFelder = sql10
               ' Eighteen columns fed from header fields and payload 0 to 11. Payload 8 goes
               ' unquoted into Re_KartenAufschlag, while 9 and 11 pass through DBZahl.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', " & sPlu(3) & ", '" & DBText(sPlu(4)) & "', '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', " & sPlu(8) & ", " & DBZahl(sPlu(9)) & ", " & CStr(DBBool(sPlu(10))) & ", " & DBZahl(sPlu(11))
            Case "41", "42"
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', " & sPlu(4) & ", '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11)) & ", " & DBZahl(sPlu(12)) & ", " & DBZahl(sPlu(13)) & ", " & DBZahl(sPlu(14))
               ' CDbl makes the comparison numeric. Only 42 adds MengeOrderID from payload 15,
               ' before any PDA columns are appended.
               If CDbl(strTextTeile(4)) = 42 Then
                  ' Bonus Menge:
                  sql11 &= ", MengeOrderID"
                  strSQLWerte &= ", " & sPlu(15)
               End If
               ' With 17 parts, Bu_PDAID and Bu_PDAServer come from 15 and 16; with 18 parts from
               ' 16 and 17. Example: DetailKZ 42 with 18 parts gives 24 columns, the base 21 plus
               ' MengeOrderID, Bu_PDAID and Bu_PDAServer.
               If ((sPlu.Length = 17) Or (sPlu.Length = 18)) Then
                  sql11 &= sqlPDA
                  If sPlu.Length = 17 Then
                     strSQLWerte &= ", " & sPlu(15) & ", '" & DBText(sPlu(16)) & "'"
                  Else
                     strSQLWerte &= ", " & sPlu(16) & ", '" & DBText(sPlu(17)) & "'"
                  End If
               End If
               strSQLFelder = sql11
            Case "46"
               strSQLFelder = sql12
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2) & ", '" & DBText(sPlu(3)) & "', " & sPlu(4) & ", '" & DBText(sPlu(5)) & "', '" & DBText(sPlu(6)) & "', '" & DBText(sPlu(7)) & "', '" & DBText(sPlu(8)) & "', '" & DBText(sPlu(9)) & "', " & DBZahl(sPlu(10)) & ", " & DBZahl(sPlu(11)) & ", " & DBZahl(sPlu(12)) & ", " & DBZahl(sPlu(13))
            Case "51"
               strSQLFelder = sql20
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "'"
            Case "52"
               strSQLFelder = sql30
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', " & sPlu(2) & ", " & sPlu(3)
            Case "53"
               strSQLFelder = sql40
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', '" & DBText(sPlu(3)) & "', '" & DBText(sPlu(4)) & "'"
            Case "54"
               strSQLFelder = sql50
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2)
            Case "55"
               strSQLFelder = sql51
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", " & sPlu(2)
            Case "57"
               strSQLFelder = sql52
               ' Here StationName and Tisch come before Re_RechnungID, matching the order of the
               ' sql52 column list rather than the other layouts.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', '" & DBText(sPlu(2)) & "', " & sPlu(3) & ", " & DBZahl(sPlu(4))
         End Select
         qSQL.Enqueue(strSQLFelder & ") VALUES (" & strSQLWerte & ");")

      Catch ex As Exception
         RaiseEvent DBLogError(" DBOpen: " & ex.Message, 1)
         Call Protokoll("Log_Bestellungen : " & ex.ToString)
      Finally
         Log_Rechnungen = nLoop
      End Try

   End Function

   ''' <summary>
   ''' Builds one Stammdaten INSERT per "V" command for DetailKZ 81 to 87, with the same header
   ''' fields first and payload 0 as Aktion.
   ''' </summary>
   Private Function Log_Stammdaten(ByVal strTextTeile As String())
      Dim nLoop As Short = 0
      Dim strSQLFelder As String = ""
      Dim strSQLWerte As String = ""
      Dim sql10 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, S_StationID, S_StationName"
      Dim sql11 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, S_StationID, S_StationName, S_TischName"
      Dim sql12 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, K_ID, K_Nummer, K_Name_1"
      Dim sql13 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, P_ID, P_Vorname, P_Name, P_R_Komplett,P_R_AllRechnung, P_R_AllKellnerBericht,P_Gesperrt, P_R_Kassieren,P_R_Storno, P_R_TischLoeschen, P_R_Rabatt, P_R_TischZugriff, P_R_Menue, P_R_Setup, P_R_Rechnung, P_R_ZahlArt, P_R_KassenBericht, P_R_StationsBericht, P_R_VArtikel, P_R_VKunden, P_R_VStationen, P_R_VBerichte, P_R_Verwaltung, P_R_VPersonal, P_R_AllBuchung,P_R_Buchung, P_R_VCards, P_R_ReUpdate, P_R_ReStorno"
      Dim sql14 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, A_PLU,A_WarenGruppe,A_Name, A_Verkaufspreis,A_AHVerkaufspreis,A_SteuerSatz,A_AHSteuerSatz,A_Aktiv,A_AHVerkauf, A_ArtikelBeilage,A_ArtikelOption, A_Preis1,A_AHPreis1,A_HHAktiv1,A_Preis2,A_AHPreis2,A_HHAktiv2,A_Preis3,A_AHPreis3,A_HHAktiv3,A_Preis4,A_AHPreis4,A_HHAktiv4,A_Preis5,A_AHPreis5,A_HHAktiv5,A_SetCredit"
      Dim sql15 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, A_WarenGruppe"
      Dim sql16 As String = "INSERT INTO Stammdaten (IsSchulung, GruppenKZ, DetailKZ, Aktion, Maschine, PersonalID, PersonalName, A_PLU, A_Name"

      Try
         Dim sPlu As String()
         sPlu = Split(strTextTeile(7), fTZD)

         Select Case strTextTeile(4)
            Case "81"
               ' Aktion "H" is stored as "U", and the flag in payload 3 goes to S_Hotel. Any other
               ' Aktion keeps its value and stores that flag under S_Aktiv.
               If sPlu(0) = "H" Then
                  sql10 = sql10 & ", S_Hotel"
                  sPlu(0) = "U"
               Else
                  sql10 = sql10 & ", S_Aktiv"
               End If
               strSQLFelder = sql10
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', " & CStr(DBBool(sPlu(3)))
            Case "82"
               strSQLFelder = sql11
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', '" & DBText(sPlu(3)) & "'"
            Case "83"
               ' For every Aktion other than "D", K_Rabatt and K_Guthaben are added from payload 4
               ' and 5. "D" rows therefore need only 4 payload parts and all others 6. The same
               ' condition is tested twice so the column and value lists stay aligned.
               If sPlu(0) <> "D" Then
                  sql12 &= ", K_Rabatt, K_Guthaben"
               End If
               strSQLFelder = sql12
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', '" & DBText(sPlu(3)) & "'"
               If sPlu(0) <> "D" Then
                  strSQLWerte = strSQLWerte & ", " & DBZahl(sPlu(4)) & ", " & DBZahl(sPlu(5))
               End If
            Case "84"
               strSQLFelder = sql13
               ' The 26 flag columns from P_R_Komplett to P_R_ReStorno take payload 4 to 29
               ' through DBBool in the listed order, so the payload needs 30 parts. Adding a
               ' permission means inserting it at the same position in both lists.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', " & sPlu(1) & ", '" & DBText(sPlu(2)) & "', '" & DBText(sPlu(3)) & "', " & CStr(DBBool(sPlu(4))) & ", " & CStr(DBBool(sPlu(5))) & ", " & CStr(DBBool(sPlu(6))) & ", " & CStr(DBBool(sPlu(7))) & ", " & CStr(DBBool(sPlu(8))) & ", " & CStr(DBBool(sPlu(9))) & ", " & CStr(DBBool(sPlu(10))) & ", " & CStr(DBBool(sPlu(11))) & ", " & CStr(DBBool(sPlu(12))) & ", " & CStr(DBBool(sPlu(13))) & ", " & CStr(DBBool(sPlu(14))) & ", " & CStr(DBBool(sPlu(15))) & ", " & CStr(DBBool(sPlu(16))) & ", " & CStr(DBBool(sPlu(17))) & ", " & CStr(DBBool(sPlu(18))) & ", " & CStr(DBBool(sPlu(19))) & ", " & CStr(DBBool(sPlu(20))) & ", " & CStr(DBBool(sPlu(21))) & ", " & CStr(DBBool(sPlu(22))) & ", " & CStr(DBBool(sPlu(23))) & ", " & CStr(DBBool(sPlu(24))) & ", " & CStr(DBBool(sPlu(25))) & ", " & CStr(DBBool(sPlu(26))) & ", " & CStr(DBBool(sPlu(27))) & ", " & CStr(DBBool(sPlu(28))) & ", " & CStr(DBBool(sPlu(29)))
            Case "85"
               strSQLFelder = sql14
               ' Payload 1 to 11 hold the base article data. Five price levels follow as triples
               ' (price, AH price, HH flag) at 12 to 14, 15 to 17, 18 to 20, 21 to 23 and 24 to
               ' 26, and 27 feeds A_SetCredit, so 28 parts are needed.
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', '" & DBText(sPlu(2)) & "', '" & DBText(sPlu(3)) & "', " & DBZahl(sPlu(4)) & ", " & DBZahl(sPlu(5)) & ", " & DBZahl(sPlu(6)) & ", " & DBZahl(sPlu(7)) & ", " & CStr(DBBool(sPlu(8))) & ", " & CStr(DBBool(sPlu(9))) & ", '" & DBText(sPlu(10)) & "', ' " & DBText(sPlu(11)) & "', " & DBZahl(sPlu(12)) & ", " & DBZahl(sPlu(13)) & ", " & CStr(DBBool(sPlu(14))) & ", " & DBZahl(sPlu(15)) & ", " & DBZahl(sPlu(16)) & ", " & CStr(DBBool(sPlu(17))) & ", " & DBZahl(sPlu(18)) & ", " & DBZahl(sPlu(19)) & ", " & CStr(DBBool(sPlu(20))) & ", " & DBZahl(sPlu(21)) & ", " & DBZahl(sPlu(22)) & ", " & CStr(DBBool(sPlu(23))) & ", " & DBZahl(sPlu(24)) & ", " & DBZahl(sPlu(25)) & ", " & CStr(DBBool(sPlu(26))) & ", " & CStr(DBBool(sPlu(27)))
            Case "86"
               strSQLFelder = sql15
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "'"
            Case "87"
               strSQLFelder = sql16
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(sPlu(0)) & "', '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sPlu(1)) & "', '" & DBText(sPlu(2)) & "'"
         End Select
         qSQL.Enqueue(strSQLFelder & ") VALUES (" & strSQLWerte & ");")

      Catch ex As Exception
         RaiseEvent DBLogError(" DBOpen: " & ex.Message, 1)
         Call Protokoll("Log_Bestellungen : " & ex.ToString)
      Finally
         Log_Stammdaten = nLoop
      End Try

   End Function

   ''' <summary>
   ''' Writes "K" commands to Einstellungen. That table has no Aktion column, so payload 0 is
   ''' skipped and payload 1 to 3 become Gruppe, Name and Wert.
   ''' </summary>
   Private Function Log_Konfiguration(ByVal strTextTeile As String())
      Dim nLoop As Short = 0
      Dim strSQLFelder As String = ""
      Dim strSQLWerte As String = ""
      ' MUST BE ADJUSTED TO THE TABLE "Einstellungen"
      Dim sql80 As String = "INSERT INTO Einstellungen (IsSchulung, GruppenKZ, DetailKZ, Maschine, PersonalID, PersonalName, Gruppe, Name, Wert"

      Try
         Dim sConfig As String()
         sConfig = Split(strTextTeile(7), fTZD)

         Select Case strTextTeile(4)
            ' For any other DetailKZ the empty Case Else leaves both strings empty, and the
            ' Enqueue below still runs.
            Case "70", "10", "11", "12", "13", "14", "19" ' Testdruck der Quittung an Kassen identifizieren, indem man das Kassensymbol sieht oder einen anderen Rechnungsdruck
               strSQLFelder = sql80
               strSQLWerte = CStr(DBBool(strTextTeile(6))) & ", " & strTextTeile(3) & ", " & strTextTeile(4) & ", '" & DBText(strTextTeile(0)) & "', " & strTextTeile(1) & ", '" & DBText(strTextTeile(2)) & "', '" & DBText(sConfig(1)) & "', '" & DBText(sConfig(2)) & "', '" & DBText(sConfig(3)) & "'"
            Case Else
         End Select
         qSQL.Enqueue(strSQLFelder & ") VALUES (" & strSQLWerte & ");")

      Catch ex As Exception
         RaiseEvent DBLogError(" DBOpen: " & ex.Message, 1)
         Call Protokoll("Log_Bestellungen : " & ex.ToString)
      Finally
         Log_Konfiguration = nLoop
      End Try

   End Function

   ''' <summary>
   ''' Must run before the timer starts. Only DoWork is attached, so the worker reports nothing on
   ''' completion and all error handling lives inside DoWork itself.
   ''' </summary>
   Private Sub InitBWSaveLog()
      Try
         bwSaveLogs = New System.ComponentModel.BackgroundWorker
         With bwSaveLogs
            .WorkerSupportsCancellation = True
            .WorkerReportsProgress = True
            AddHandler .DoWork, AddressOf bwSaveLogs_DoWork
         End With
      Catch ex As Exception
         Call Protokoll("InitBWSaveLog : " & ex.ToString, True)
      End Try
   End Sub
   ''' <summary>
   ''' Runs on a thread-pool thread in two phases. First it drains qCommands, turning each command
   ''' into a queued INSERT. Then, if any statements are pending, it writes them all over one
   ''' connection in one transaction. The Log_ functions and every DBLogError handler run on this
   ''' thread as well.
   ''' </summary>
   Private Sub bwSaveLogs_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      Dim qCommand As String = ""
      Try
         While qCommands.Count <> 0
            ' Peek now and Dequeue after processing keep the command in the queue while it is
            ' parsed. It is removed whether it produced a statement, failed or was ignored, so a
            ' bad command cannot block the queue. Count is re-read each round, so commands added
            ' meanwhile are handled in the same pass.
            qCommand = qCommands.Peek

            Dim sTeile As String()
            ' auswerten
            sTeile = Split(qCommand, fTZ)

            ' Shorter commands are dropped without any log entry, but they are still dequeued
            ' below.
            If sTeile.Length >= 8 Then ' only if i get 8 or more (up to the values in sTeile(7)) this will be valid
               ' The letter in part 5 selects the handler. An unknown letter is only logged, and
               ' the command is removed like any other.
               Select Case sTeile(5)
                  Case "A"
                     Call Log_Bestellungen(sTeile)
                  Case "R"
                     Call Log_Rechnungen(sTeile)
                  Case "V"
                     Call Log_Stammdaten(sTeile)
                  Case "K"
                     Call Log_Konfiguration(sTeile)
                  Case Else
                     Call Protokoll(Now & "  UNBEKANNTE SCHL.NUMMER = " & sTeile(5))
               End Select
            End If

            ' Dequeue fails with InvalidOperationException when another thread, for example Stopp
            ' through Clear, emptied the queue after Peek. Exit Sub then also skips the SQL phase
            ' for this run.
            Try
               qCommands.Dequeue()
            Catch invOpExc As InvalidOperationException
               ' wenn die Queue leer ist, dann - weg hier
               Exit Sub
            Catch ex As Exception
               Call Protokoll("bwSaveLogs_DoWork - Kommando löschen : " & ex.ToString)
            End Try
         End While

         Application.DoEvents()
         ' If Open or BeginTransaction fails, no statement is dequeued and the whole batch stays
         ' queued. It is only written when a later command starts a new run.
         If qSQL.Count > 0 Then
            Using dbConn As New OleDbConnection(DBConnString)
               Dim dbCmd As New OleDbCommand
               dbCmd.Connection = dbConn
               Dim dbTx As OleDbTransaction
               Try
                  dbConn.Open() ' VERBINDUNG aufbügeln ... :-))
                  ' One ReadCommitted transaction groups all pending statements and is committed
                  ' only after the loop has emptied qSQL.
                  dbTx = dbConn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
                  dbCmd.Connection = dbConn
                  dbCmd.Transaction = dbTx
                  ' Statements queued during the loop are included because Count is re-read each
                  ' round.
                  Do While qSQL.Count <> 0
                     ' A failing INSERT is logged and raised with severity 0, then dequeued like a
                     ' successful one. It is dropped while the rest of the batch continues and is
                     ' committed.
                     Try
                        dbCmd.CommandText = qSQL.Peek
                        dbCmd.ExecuteNonQuery()
                     Catch ex As Exception
                        Call Protokoll(Now & " .ExecSQLNonQuery( : " & dbCmd.CommandText & vbCrLf & " => " & ex.Message)
                        RaiseEvent DBLogError(Now & " .ExecSQLNonQuery: " & dbCmd.CommandText & vbCrLf & " => " & ex.Message, 0)
                     End Try
                     qSQL.Dequeue()
                  Loop
                  ' dbCmd is set to Nothing before Commit. If Commit throws, the Catch reads
                  ' CommandText through ?. and gets Nothing instead of raising a
                  ' NullReferenceException. By then every statement has already left qSQL.
                  dbCmd.Dispose()
                  dbCmd = Nothing
                  dbTx.Commit()
               Catch ex As Exception
                  Call Protokoll(Now & " .ExecSQLNonQuery( : " & dbCmd?.CommandText & vbCrLf & " => " & ex.Message)
                  RaiseEvent DBLogError(Now & " .ExecSQLNonQuery: " & dbCmd?.CommandText & vbCrLf & " => " & ex.Message, 0)
               End Try
            End Using
         End If
         Application.DoEvents()

      Catch ex As Exception
         Call Protokoll("bwSaveLogs_DoWork " & ex.ToString, True)
      End Try
   End Sub

   ''' <summary>
   ''' nStufe is 1 for failures while parsing or building a statement and 0 for failed execution.
   ''' The event is raised from the worker thread, so handlers that touch Windows Forms controls
   ''' need to marshal to the UI thread.
   ''' </summary>
   Public Event DBLogError(ByVal msg As String, ByVal nStufe As Short)

#Region "API FUNCTION IMPORTS"
   ''' <summary>
   ''' Binds the wide-character entry point GetPrivateProfileStringW, so nSize counts characters of
   ''' the buffer passed as lpReturnedString. The result is the number of characters copied.
   ''' </summary>
   Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, _
                                                                                                         ByVal lpKeyName As String, _
                                                                                                         ByVal lpDefault As String, _
                                                                                                         ByVal lpReturnedString As String, _
                                                                                                         ByVal nSize As Integer, _
                                                                                                         ByVal lpFileName As String) As Integer
#End Region

End Class
