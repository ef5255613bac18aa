' Beispiel-Host: tut, was die Gastrokasse tut. Aufruf: Kasse.exe <Datenordner> <Logordner>,
' jede Zeile der Standardeingabe geht an SaveText.
Imports System.Windows.Forms

Module Kasse
    Sub Main(ByVal args As String())
        Dim oLog As New SyvaVik.Main
        AddHandler oLog.DBLogError, Sub(msg As String, nStufe As Short) Console.WriteLine(msg)
        oLog.Start(args(0), args(1))

        Dim szZeile As String = Console.ReadLine()
        Do While szZeile IsNot Nothing
            oLog.SaveText(szZeile)
            szZeile = Console.ReadLine()
        Loop

        ' Nachrichtenschleife, bis der Timer alles an den BackgroundWorker übergeben hat und dieser fertig ist.
        Do While oLog.qCommands.Count > 0 OrElse oLog.bwSaveLogs.IsBusy
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        oLog.Stopp()
    End Sub
End Module
