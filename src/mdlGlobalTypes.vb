' Shared paths, the database connection and helpers for logging and for building Access SQL
' fragments. Protokoll appends lines to a log file under LogPath. DBInit builds a Jet connection
' string from DataPath and a password assembled at runtime, then opens the shared DBConnection.
' DB_Open creates that connection lazily, and DB_Close closes it and clears it. DBZahl, DBBool,
' DBText and DBDatum turn values into text that can go straight into SQL statements. DataPath and
' LogPath must be assigned before any logging or DBInit call, because both build file paths from
' them.
Imports System.Data.OleDb
Imports System.IO

Module mdlGlobalTypes

#Region "1. Enumerates, Constants and Types"
    Public Const PVLOGFile As String = "PVGKFL.log"
    Public Const PVErrorFile As String = "PVGKFLErrors.log"

    Public DataPath As String = ""
    Public LogPath As String = ""

    ' MERKER:   Boolean im Programm.             ksboolSoll
    '           Boolean für DB ('Ja','Nein').    ksboolSoll.ToString
    '           Boolean für DB (Wahr, Falsch).   switch("Ja","Wahr", "Nein","Falsch", ksboolSoll)
    ' VORSICHT: in der DB gibt's nur True, Null :-(
    Public Const fTZ As String = "]~["
    Public Const fTZD As String = "}°{"
    Public Const p1 As String = "k"
    Public Const p2 As String = "sPv"
    Public Const p3 As String = "#14?"
    Public p4 As Short = 89
    Public p5 As Short = 2

    ''' <summary>
    ''' The one connection used by the whole program. DBInit creates it, and DB_Close sets it back
    ''' to Nothing.
    ''' </summary>
    Public DBConnection As System.Data.OleDb.OleDbConnection = Nothing
    Public DBConnString As String = ""

    ''' <summary>
    ''' DBText checks input against aBadWords, not against this string. It reads aBadWords only when
    ''' bCheckBadWords is True, and aBadWords stays Nothing until something assigns it.
    ''' </summary>
    Public szBadWords As String = "INSERT,SELECT,UPDATE,DELETE,ALTER,USE"
    Public aBadWords As String() = Nothing

#End Region

#Region "2. Central Functions"
    ''' <summary>
    ''' Writes to the error log when bError is set and to the normal log otherwise. nStufe indents
    ''' the line by 25 spaces per level, so nStufe 2 gives 50 spaces. Every exception is swallowed,
    ''' so a logging failure never reaches the caller.
    ''' </summary>
    Public Sub Protokoll(ByVal txt As String, Optional ByVal bError As Boolean = False, Optional ByVal nStufe As Short = 0)
        Dim sPath As String = LogPath & "\" & PVLOGFile
        Try
            If bError Then sPath = LogPath & "\" & PVErrorFile

            Using fsScreen As New FileStream(sPath, FileMode.OpenOrCreate, FileAccess.Write)
                Using swWriter As New StreamWriter(fsScreen)
                    ' OpenOrCreate starts writing at offset 0, so seeking to the end is what makes
                    ' each call append instead of overwriting.
                    swWriter.BaseStream.Seek(0, SeekOrigin.End)

                    If bError Then txt = ControlChars.NewLine & Space(10) & " ! ! ! ! !   F E H L E R  " & My.Application.Info.Version.ToString & "  " & Now & " : " & txt & ControlChars.NewLine
                    If nStufe > 0 Then txt = Space(nStufe * 25) & txt

                    swWriter.WriteLine(txt)
                    swWriter.Close()
                End Using
                fsScreen.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DBInit()
        Dim szPW As String = ""
        Try
            ' The password is assembled from p1 upper-cased, then p2 and p3, then the product p4
            ' times p5 cubed, written as text.
            szPW = UCase(p1) & p2 & p3 & (p4 * p5 ^ 3).ToString

            ' A Jet .ldb lock file that exists before connecting means the database is already
            ' open or was left locked. It is only logged here.
            If File.Exists(DataPath & "\PVGKFLog.ldb") Then
                Protokoll(Now & ": " & DataPath & "\PVGKFLog.ldb existiert bereits  v o r m  Herstellen der Verbindung in DBInit")
            End If

            DBConnString = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" & DataPath & "\PVGKFLog.mdb; Jet OLEDB:Database Password=" & szPW & ";"

            DBConnection = New System.Data.OleDb.OleDbConnection(DBConnString)

            ' If opening fails, the error is logged and DBConnection stays as a created but closed
            ' connection.
            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()

        Catch ex As Exception
            Protokoll("DBInit : " & ex.ToString, True)
        End Try
    End Sub

    Public Sub DB_Open()
        Try
            ' If DBInit fails before it creates the connection, DBConnection is still Nothing. The
            ' next line then throws, and that exception is swallowed silently.
            If DBConnection Is Nothing Then DBInit()
            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DB_Close()
        Try
            If Not DBConnection Is Nothing Then
                If DBConnection.State = ConnectionState.Open Then DBConnection.Close()
                ' Clearing the field makes the next DB_Open call DBInit again and build a fresh
                ' connection.
                DBConnection = Nothing
            End If
        Catch ex As Exception
            Protokoll(" DBClose: " & ex.Message, True)
        End Try

    End Sub

    ' ======================================================
    Public Function DBZahl(ByVal obj As Object) As String
        ' Umrechnung von TextZahl in std. Zahl für DB
        Try
            If Not IsNumeric(obj) Then Return Nothing
            ' Swaps the decimal comma for a dot so Jet SQL can read it, for example 3,5 becomes
            ' 3.5. Input that is not numeric returns Nothing.
            DBZahl = Replace(obj, ",", ".")
        Catch ex As Exception
            Protokoll(" ! ! ! " & Now & " ksDBZahl: Fehler beim Umwandeln in Zahl für Datenbank " & ex.Message, False)
            Return Nothing
        End Try
    End Function

    Public Function DBBool(ByVal obj As Object) As Boolean
        ' Umrechnung von 'Wahr'/'Falsch' Booleans in true/Null Booleans für die DB
        Dim bWert As Boolean = False
        Try
            ' Only the three listed spellings count as False. Any other text, including an empty
            ' string, becomes True. A Nothing argument makes ToString throw, and the Catch returns
            ' False.
            Select Case obj.ToString
                Case "False", "Falsch", "0"
                    bWert = False
                Case Else
                    bWert = True
            End Select
            Return bWert
        Catch ex As Exception
            Protokoll(" ! ! ! " & Now & " ksDB.DBText: Fehler beim Überprüfen auf Boolean-Werte für Datenbank " & ex.Message, False)
            bWert = False
            Return bWert
        End Try
    End Function

    Public Function DBText(ByVal obj As Object, Optional ByVal bCheckBadWords As Boolean = False) As String
        ' **********  Eingabeformat: String    Ausgabeformat: SQL-Command-konforme Zeichenfolge (›´‹)
        ' **********  Text/String für Access auf Gültigkeit prüfen und ggf. konvertieren, übergebenes objekt(obj) oder Variable
        Try
            If obj Is Nothing Or IsDBNull(obj) Then Return Nothing
            If bCheckBadWords Then
                For ii As Integer = 0 To aBadWords.Length - 1
                    ' This is an upper-cased substring test, so a word such as USER contains USE
                    ' and is rejected. The user sees a message box and the function returns
                    ' Nothing.
                    If InStr(obj.ToString.ToUpper, aBadWords(ii)) Then
                        MsgBox("Die Verwendung der Schluesselworte " & _
                        aBadWords(ii) & _
                        " ist nicht erlaubt. Bitte korrgieren Sie Ihre Eingabe.", , "Fehler aufgetreten..")
                        DBText = Nothing
                        Exit Function
                    End If
                Next
            End If
            ' Eingabe erlaubt. Eigentlicher Konvertierungsschritt:
            DBText = Replace(obj, "'", "''")

        Catch ex As Exception
            Protokoll(" ksDB.DBText: Fehler beim Überprüfen der Texte auf Sonderzeichen für Datenbank " & ex.Message, True)
            Return Nothing
        End Try
    End Function

    Public Function DBDatum(ByVal mD As Object, Optional ByVal WithTime As Boolean = True) As String

        Dim tD As Date

        Try
            ' The unquoted word Null is returned so callers can paste it directly into SQL.
            If IsDBNull(mD) = True Then Return "Null"
            If IsDate(mD) Then
                tD = CType(mD, Date)

                ' Years before 1901 are moved forward to 1901 and month and day are kept, for
                ' example year 1850 is shifted by 51 years.
                If tD.Year < 1901 Then
                    tD = DateAdd(DateInterval.Year, 1901 - tD.Year, tD)
                End If

                ' Builds a Jet #month/day/year# literal without zero padding. Month 3 and day 7
                ' give #3/7/ followed by the year, and the time part is appended the same way as
                ' H:m:s.
                DBDatum = "#" & tD.Month & "/" & tD.Day & "/" & tD.Year

                If WithTime Then
                    DBDatum &= " " & tD.Hour & ":" & tD.Minute & ":" & tD.Second
                End If

                DBDatum = DBDatum & "#"
            Else
                DBDatum = "Null"
            End If

        Catch ex As Exception
            Protokoll(" DBDatum: " & ex.Message, True)
            DBDatum = "Null"
        End Try

    End Function

#End Region

End Module
