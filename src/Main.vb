Module Demarrage
    ' Copie de l'historique, faite dans le dossier de travail
    Public Const METEO_COPY As String = "meteo_copy.txt"

    Sub Main()
        Application.Run(formexe)
    End Sub
End Module
