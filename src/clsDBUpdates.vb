Imports System.Data.OleDb

Public Class clsDBUpdates
    ' Bringt die Log-Datenbank, die DBInit geöffnet hat, auf den Stand szVersion. Es wird keine .mdb
    ' ausgeliefert: hier steht das Schema, mit jeder Spalte, die die INSERTs in Main nennen.
    ' Typen: Text in Hochkommas TEXT(255), DBZahl DOUBLE, DBBool YESNO, blanke Zahl LONG
    ' (Menge kommt blank und über DBZahl, daher DOUBLE).
    Private Const szKopf As String = "IsSchulung YESNO, GruppenKZ LONG, DetailKZ LONG, Maschine TEXT(255), PersonalID LONG, PersonalName TEXT(255)"

    ''' <summary>
    ''' Each row pairs a table name (column 0) with its column list (column 1). Only missing tables
    ''' are created from it, so a column added to a list here never reaches a database where that
    ''' table already exists.
    ''' </summary>
    Private ReadOnly aTabellen As String(,) = { _
        {"Bewegungsdaten", szKopf & ", Aktion TEXT(255), Bu_OrderID LONG, Menge DOUBLE, KundenNummer TEXT(255), StationID LONG, StationName TEXT(255), Tisch TEXT(255), " & _
            "PLU TEXT(255), Warengruppe TEXT(255), Gericht TEXT(255), Gast LONG, VKDefault DOUBLE, VKPreis DOUBLE, GrundPreisAnpassung TEXT(255), Steuersatz DOUBLE, " & _
            "MengeOrderID LONG, Beilage TEXT(255), AHVerkauf YESNO, HappyHourPreis YESNO, Bu_BeilageZurOrderID LONG, Bu_PDAID LONG, Bu_PDAServer TEXT(255), St_ID LONG, " & _
            "Bu_NewPersonalID LONG, bu_NewPersonalName TEXT(255), Re_RechnungID LONG, Re_ZahlArt TEXT(255), Re_KartenBetreiber TEXT(255), Re_KartenAufschlag LONG, " & _
            "Re_RabattProzent DOUBLE, Re_CreditUse YESNO, Re_CreditSumme DOUBLE, Re_ReDetailID LONG, Ho_Art TEXT(255), Ho_BID LONG, Re_New_Or_OldRID LONG, " & _
            "Re_AnzahlGaeste LONG, Re_TipBetrag DOUBLE"}, _
        {"Stammdaten", szKopf & ", Aktion TEXT(255), S_StationID LONG, S_StationName TEXT(255), S_Hotel YESNO, S_Aktiv YESNO, S_TischName TEXT(255), K_ID LONG, " & _
            "K_Nummer TEXT(255), K_Name_1 TEXT(255), K_Rabatt DOUBLE, K_Guthaben DOUBLE, P_ID LONG, P_Vorname TEXT(255), P_Name TEXT(255), P_R_Komplett YESNO, " & _
            "P_R_AllRechnung YESNO, P_R_AllKellnerBericht YESNO, P_Gesperrt YESNO, P_R_Kassieren YESNO, P_R_Storno YESNO, P_R_TischLoeschen YESNO, P_R_Rabatt YESNO, " & _
            "P_R_TischZugriff YESNO, P_R_Menue YESNO, P_R_Setup YESNO, P_R_Rechnung YESNO, P_R_ZahlArt YESNO, P_R_KassenBericht YESNO, P_R_StationsBericht YESNO, " & _
            "P_R_VArtikel YESNO, P_R_VKunden YESNO, P_R_VStationen YESNO, P_R_VBerichte YESNO, P_R_Verwaltung YESNO, P_R_VPersonal YESNO, P_R_AllBuchung YESNO, " & _
            "P_R_Buchung YESNO, P_R_VCards YESNO, P_R_ReUpdate YESNO, P_R_ReStorno YESNO, A_PLU TEXT(255), A_WarenGruppe TEXT(255), A_Name TEXT(255), " & _
            "A_Verkaufspreis DOUBLE, A_AHVerkaufspreis DOUBLE, A_SteuerSatz DOUBLE, A_AHSteuerSatz DOUBLE, A_Aktiv YESNO, A_AHVerkauf YESNO, A_ArtikelBeilage TEXT(255), " & _
            "A_ArtikelOption TEXT(255), A_Preis1 DOUBLE, A_AHPreis1 DOUBLE, A_HHAktiv1 YESNO, A_Preis2 DOUBLE, A_AHPreis2 DOUBLE, A_HHAktiv2 YESNO, A_Preis3 DOUBLE, " & _
            "A_AHPreis3 DOUBLE, A_HHAktiv3 YESNO, A_Preis4 DOUBLE, A_AHPreis4 DOUBLE, A_HHAktiv4 YESNO, A_Preis5 DOUBLE, A_AHPreis5 DOUBLE, A_HHAktiv5 YESNO, A_SetCredit YESNO"}, _
        {"Einstellungen", szKopf & ", Gruppe TEXT(255), Name TEXT(255), Wert TEXT(255)"}}

    ''' <summary>
    ''' Every step runs inside one Try, so the first exception skips the rest and goes to Protokoll.
    ''' The version row is written last, so after a failure the stored version stays old and the
    ''' next call runs the table checks again.
    ''' </summary>
    Public Sub CheckDB(ByVal szVersion As String)
        Try
            Call DB_Open()
            ' Eine Datenbank ohne Tabelle DBVersion gilt als neu.
            If TabelleFehlt("DBVersion") Then
                ' A freshly created DBVersion is empty and skips the version comparison, so the
                ' tables are created and the version row is written below.
                Ausfuehren("CREATE TABLE DBVersion (Version TEXT(50))")
            ElseIf CStr(Ausfuehren("SELECT Version FROM DBVersion")) = szVersion Then
                Exit Sub
            End If

            ' GetLength(0) counts the rows, one per table (three here).
            For ii As Integer = 0 To aTabellen.GetLength(0) - 1
                ' Existing tables are left as they are, so rows logged by earlier runs survive a
                ' restart.
                If TabelleFehlt(aTabellen(ii, 0)) Then
                    Ausfuehren("CREATE TABLE " & aTabellen(ii, 0) & " (" & aTabellen(ii, 1) & ")")
                End If
            Next

            ' Deleting before inserting keeps exactly one version row, whatever the table held
            ' before.
            Ausfuehren("DELETE FROM DBVersion")
            ' The ? placeholder is bound positionally to szVersion through Ausfuehren.
            Ausfuehren("INSERT INTO DBVersion (Version) VALUES (?)", szVersion)
        Catch ex As Exception
            Protokoll("clsDBUpdates.CheckDB : " & ex.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' Probes by counting rows. Any exception, not only a missing table, yields True, and a CREATE
    ''' TABLE that then fails ends up in CheckDB's Catch.
    ''' </summary>
    Private Function TabelleFehlt(ByVal szTabelle As String) As Boolean
        Try
            Ausfuehren("SELECT COUNT(*) FROM " & szTabelle)
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Values are added in order under one shared name. OLE DB binds them by position to the ?
    ''' marks, so aWerte must follow the placeholder order. DDL and DELETE results are ignored by
    ''' the callers. The command is disposed here, but the connection stays open.
    ''' </summary>
    Private Function Ausfuehren(ByVal szSQL As String, ByVal ParamArray aWerte() As Object) As Object
        Using dbCmd As New OleDbCommand(szSQL, DBConnection)
            For Each oWert As Object In aWerte
                dbCmd.Parameters.AddWithValue("Wert", oWert)
            Next
            Return dbCmd.ExecuteScalar()
        End Using
    End Function

End Class
