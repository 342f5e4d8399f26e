''' <summary>
''' Configures the loader from application settings and drives it from a timer: on load, the history
''' file name, driver flag and connection string go into XNETDll and DB.db, then Timer2 starts and
''' each tick calls XNETDll.Lit_Fichier. The button toggles the shared running flag, and the
''' remaining methods display the log, file date and current DataRecord.
''' </summary>
Public Class formexe
    ' Ligne où un chargement a été interrompu
    Public LigneNr As Integer

    Private Sub formexe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        XNETDll.NomFich = ConfigurationManager.AppSettings("NomFich")
        DB.db.I_drv = ConfigurationManager.AppSettings("I_drv")
        DB.db.ConnStr = ConfigurationManager.AppSettings("ConnStr")
        DB.db.running = True
        Timer2.Start()
    End Sub
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        XNETDll.Lit_Fichier()
    End Sub
    Private Sub BtMarche_Click(sender As Object, e As EventArgs) Handles BtMarche.Click
        If DB.db.running Then
            ' Stopping only clears the flag shared with the loader; the timer is not stopped here.
            DB.db.running = False
            BtMarche.Text = "Marche"
        Else
            DB.db.running = True
            BtMarche.Text = "Arrêt"
            ' The timer is restarted so that reading resumes on the next tick.
            Timer2.Start()
        End If
    End Sub
    Public Sub log(ByVal msg As String)
        TexLog.AppendText(msg & vbCrLf)
    End Sub
    ' Date d'écriture de l'historique
    Public Sub MaJ_TexF(ByVal s As String)
        TexF.Text = s
    End Sub
    ' Date locale du dernier enregistrement chargé
    Public Sub MaJ_textB()
        ' recdateTZ must hold exactly twelve digits in yyyyMMddHHmm form, or ParseExact throws.
        textB.Text = Date.ParseExact(DB.db.DataRecord.recdateTZ, "yyyyMMddHHmm", Nothing)
    End Sub
    Public Sub Affiche_Data()
        With DB.db.DataRecord
            TexData.Text = "Temp. ext. : " & .outsideTemp & " °C" & vbCrLf & "Humidité : " & .outsideHum & " %" & vbCrLf &
                "Pression mer : " & .sealevelpressure & " hPa" & vbCrLf & "Vent : " & .windSpeed & " km/h" & vbCrLf &
                "Rafale : " & .hiWindSpeed & " km/h" & vbCrLf & "Direction : " & .windDirection & " °" & vbCrLf & "Pluie : " & .rain & " mm"
        End With
        ' Lets the form repaint while loading runs on the UI thread.
        Application.DoEvents()
    End Sub
End Class
