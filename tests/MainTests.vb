Imports System.IO
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit

' Main hält seinen Zustand in Modul-Globalen: nie zwei Tests gleichzeitig.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainTests
    ''' <summary>
    ''' A K/70 settings record: header fields split by "]~[", details by "}°{". Konfiguration_K70
    ''' expects Kasse1, 7, Anna in Maschine, PersonalID and PersonalName, 7 and 70 in GruppenKZ and
    ''' DetailKZ, "Falsch" as IsSchulung False, and Drucker, Bon, Ja as Gruppe, Name and Wert. The
    ''' first detail "x" is not stored.
    ''' </summary>
    Private Const K70 As String = "Kasse1]~[7]~[Anna]~[7]~[70]~[K]~[Falsch]~[x}°{Drucker}°{Bon}°{Ja"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty temp folder, used
    ''' as both data and log folder.
    ''' </summary>
    Private ReadOnly szOrdner As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Filled by the DBLogError handler in Kasse; tests assert on how many messages arrived.
    ''' </summary>
    Private ReadOnly aFehler As New List(Of String)

    ' Wie die Gastrokasse: Start, SaveText, Nachrichtenschleife, bis alles geschrieben ist, Stopp.
    Private Sub Kasse(ByVal ParamArray aTexte As String())
        Dim oLog As New SyvaVik.Main
        AddHandler oLog.DBLogError, Sub(msg As String, nStufe As Short) aFehler.Add(msg)
        oLog.Start(szOrdner, szOrdner)
        For Each szText As String In aTexte
            oLog.SaveText(szText)
        Next
        ' DoEvents lets the queued texts move on to the BackgroundWorker. The wait ends once the
        ' queue is empty and the worker is idle, or after 20 seconds.
        Pumpen(Function() oLog.qCommands.Count = 0 AndAlso Not oLog.bwSaveLogs.IsBusy, 20)
        oLog.Stopp()
    End Sub

    ''' <summary>
    ''' Never fails on timeout; the assertions that follow show whether the condition was reached.
    ''' </summary>
    Private Shared Sub Pumpen(ByVal bFertig As Func(Of Boolean), ByVal nSekunden As Integer)
        Dim dBis As Date = Now.AddSeconds(nSekunden)
        Do Until bFertig() OrElse Now > dBis
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Function Zeilen(ByVal szSQL As String) As List(Of Object())
        Dim aZeilen As New List(Of Object())
        ' Opens the log database file directly with SQLite, the format the OleDb stub writes to
        ' that path.
        Using dbConn As New SqliteConnection("Data Source=" & Path.Combine(szOrdner, "PVGKFLog.mdb"))
            dbConn.Open()
            Using dbCmd As New SqliteCommand(szSQL, dbConn), dbReader As SqliteDataReader = dbCmd.ExecuteReader()
                While dbReader.Read()
                    ' The upper bound FieldCount - 1 gives one slot per column. SQL NULLs arrive
                    ' as DBNull.Value, which the Stammdaten tests compare against.
                    Dim aWerte(dbReader.FieldCount - 1) As Object
                    dbReader.GetValues(aWerte)
                    aZeilen.Add(aWerte)
                End While
            End Using
        End Using
        Return aZeilen
    End Function

    Private Function LogText() As String
        Dim szDatei As String = Path.Combine(szOrdner, "PVGKFL.log")
        ' Returns empty text when no log file exists yet, so Contains assertions fail normally
        ' instead of throwing.
        Return If(File.Exists(szDatei), File.ReadAllText(szDatei), "")
    End Function

    <Fact>
    Public Sub Start_LegtTabellenAn_UndZweiterStartBehaeltZeilen()
        Kasse(K70)
        ' The second run finds the stored version equal, so no tables are recreated and the single
        ' Einstellungen row from the first run remains.
        Kasse()
        Assert.Equal(4, Zeilen("SELECT name FROM sqlite_master WHERE type = 'table' AND name IN ('DBVersion', 'Bewegungsdaten', 'Stammdaten', 'Einstellungen')").Count)
        Assert.Equal("1.1.012", Zeilen("SELECT Version FROM DBVersion").Single()(0))
        Assert.Single(Zeilen("SELECT * FROM Einstellungen"))
    End Sub

    <Fact>
    Public Sub Bestellungen_A21_UndA30MitBeilage()
        ' The DetailKZ 21 details map in order to Aktion, Bu_OrderID, Menge, and so on. Menge "2"
        ' comes back as 2.0 because the column is DOUBLE.
        Kasse("Kasse1]~[7]~[Anna]~[2]~[21]~[A]~[0]~[N}°{1001}°{2}°{K-5}°{3}°{Bar}°{T4}°{P12}°{Getraenke}°{Bier",
              "Kasse1]~[7]~[Anna]~[2]~[30]~[A]~[0]~[B}°{1002}°{Kasse2}°{8}°{Bert}°{K-6}°{4}°{Saal}°{T9}°{P13}°{Beilagen}°{Pommes}°{3,5}°{3}°{19}°{1}°{0}°{Ketchup}°{Falsch}°{G}°{Falsch}°{1001")
        Assert.Equal({"N", 1001L, 2.0, "K-5", 3L, "Bar", "T4", "P12", "Getraenke", "Bier"},
                     Zeilen("SELECT Aktion, Bu_OrderID, Menge, KundenNummer, StationID, StationName, Tisch, PLU, Warengruppe, Gericht FROM Bewegungsdaten WHERE DetailKZ = 21").Single())
        ' For DetailKZ 30 the Maschine, PersonalID and PersonalName come from the details (Kasse2,
        ' 8, Bert), not from the header (Kasse1, 7, Anna).
        Assert.Equal({"B", 1002L, "Kasse2", 8L, "Bert", "Pommes", 3.0, 19.0, "Ketchup", 1001L},
                     Zeilen("SELECT Aktion, Bu_OrderID, Maschine, PersonalID, PersonalName, Gericht, VKPreis, Steuersatz, Beilage, Bu_BeilageZurOrderID FROM Bewegungsdaten WHERE DetailKZ = 30").Single())
    End Sub

    <Fact>
    Public Sub Rechnungen_R42_MitMengeOrderIDUndPDA()
        Kasse("Kasse1]~[7]~[Anna]~[4]~[42]~[R]~[0]~[N}°{500}°{501}°{K-5}°{3}°{Bar}°{T4}°{P12}°{Getraenke}°{Bier}°{3,5}°{3,5}°{19}°{2}°{10}°{1001}°{77}°{PDA-Server")
        Assert.Equal({500L, 501L, "Bier", 2.0, 10.0, 1001L, 77L, "PDA-Server"},
                     Zeilen("SELECT Re_RechnungID, Re_ReDetailID, Gericht, Menge, Re_RabattProzent, MengeOrderID, Bu_PDAID, Bu_PDAServer FROM Bewegungsdaten WHERE DetailKZ = 42").Single())
    End Sub

    <Fact>
    Public Sub Stammdaten_V81Hotel_UndV83Loeschen()
        ' The detail "H" of the 81 record is expected as Aktion "U". S_Aktiv, which the record
        ' leaves out, is stored as NULL.
        Kasse("Kasse1]~[7]~[Anna]~[8]~[81]~[V]~[0]~[H}°{12}°{Terrasse}°{Ja",
              "Kasse1]~[7]~[Anna]~[8]~[83]~[V]~[0]~[D}°{40}°{K-40}°{Meier")
        Assert.Equal({"U", 12L, "Terrasse", True, DBNull.Value},
                     Zeilen("SELECT Aktion, S_StationID, S_StationName, S_Hotel, S_Aktiv FROM Stammdaten WHERE DetailKZ = 81").Single())
        Assert.Equal({"D", 40L, "K-40", "Meier", DBNull.Value, DBNull.Value},
                     Zeilen("SELECT Aktion, K_ID, K_Nummer, K_Name_1, K_Rabatt, K_Guthaben FROM Stammdaten WHERE DetailKZ = 83").Single())
    End Sub

    <Fact>
    Public Sub Konfiguration_K70()
        Kasse(K70)
        Assert.Equal({False, 7L, 70L, "Kasse1", 7L, "Anna", "Drucker", "Bon", "Ja"}, Zeilen("SELECT * FROM Einstellungen").Single())
    End Sub

    <Fact>
    Public Sub Regeln_DBZahl_DBText_DBBool()
        ' "3,5" uses a decimal comma and must arrive as 3.5; the apostrophes in O'Brien and D'Arcy
        ' must be stored unchanged.
        Kasse("Kasse1]~[7]~[O'Brien]~[8]~[83]~[V]~[0]~[U}°{41}°{K-41}°{D'Arcy}°{3,5}°{10",
              "Kasse1]~[7]~[Anna]~[7]~[70]~[K]~[False]~[x}°{G}°{N}°{False",
              "Kasse1]~[7]~[Anna]~[7]~[70]~[K]~[0]~[x}°{G}°{N}°{0",
              "Kasse1]~[7]~[Anna]~[7]~[70]~[K]~[Nein]~[x}°{G}°{N}°{Nein")
        Assert.Equal({"O'Brien", "D'Arcy", 3.5, 10.0}, Zeilen("SELECT PersonalName, K_Name_1, K_Rabatt, K_Guthaben FROM Stammdaten").Single())
        ' Ordered by Wert ("0", "False", "Nein"): "0" and "False" give False, while "Nein" is
        ' expected to give True.
        Assert.Equal({False, False, True}, Zeilen("SELECT IsSchulung FROM Einstellungen ORDER BY Wert").Select(Function(a) a(0)).ToArray())
    End Sub

    <Fact>
    Public Sub Fehlerpfade_UnbekannteArt_UnbekannteDetailKZ()
        ' Art X is logged as an unknown key and writes nothing. DetailKZ 99 makes ExecSQLNonQuery
        ' fail once, raising exactly one DBLogError. Only the two K70 rows reach Einstellungen.
        Kasse(K70,
              "Kasse1]~[7]~[Anna]~[7]~[70]~[X]~[0]~[x}°{G}°{N}°{W",
              "Kasse1]~[7]~[Anna]~[7]~[99]~[K]~[0]~[x}°{G}°{N}°{W",
              K70)
        Assert.Equal(2, Zeilen("SELECT * FROM Einstellungen").Count)
        Assert.Contains("UNBEKANNTE SCHL.NUMMER = X", LogText())
        Assert.Contains(".ExecSQLNonQuery", Assert.Single(aFehler))
        Assert.Contains(".ExecSQLNonQuery", LogText())
    End Sub

    <Fact>
    Public Sub ZuKurzeTexte_WerdenUebersprungen_UndHaltenDieQueueNichtAuf()
        ' Texts with too few fields are skipped without an error event, and the K70 after them is
        ' still written.
        Kasse("a]~[b]~[c]~[d", "Kasse1]~[7]~[Anna]~[7]~[70]~[K]~[0", K70)
        Assert.Empty(aFehler)
        Assert.Single(Zeilen("SELECT * FROM Einstellungen"))
    End Sub

    <Fact>
    Public Sub Stopp_VerwirftUngeschriebeneTexte_UndMeldetSperrdatei()
        Dim oLog As New SyvaVik.Main
        oLog.Start(szOrdner, szOrdner)
        oLog.SaveText(K70)
        ' A lock file present at Stopp must produce the "existiert immer" log entry.
        File.WriteAllText(Path.Combine(szOrdner, "PVGKFLog.ldb"), "")
        oLog.Stopp()
        ' Stopp runs without any message pumping, so the queued K70 is discarded rather than
        ' written.
        Assert.Empty(oLog.qCommands)
        Assert.Contains("PVGKFLog.ldb existiert immer", LogText())
        ' Waits two seconds while pumping messages, giving any late timer a chance to write before
        ' checking that nothing arrived.
        Pumpen(Function() False, 2)
        Assert.Empty(Zeilen("SELECT * FROM Einstellungen"))
    End Sub
End Class
