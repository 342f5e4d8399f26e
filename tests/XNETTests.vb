Public Class XNETTests
    Const Cnx = "Server=127.0.0.1;Port=3306;Database=xnet2sql;User ID=xnet2sql;Password=xnet2sql"
    ' Ligne d'historique : date, heure UT, temp. ext., vent et rafale en m/s, total de pluie ; N/A et vide en 18 et 19
    Shared Function Ligne(heure As String, temp As String, vent As String, pluie As String) As String
        Return "20261215;" & heure & ";1010.1;1013.2;20.5;45;0;" & temp & ";80;2.1;4.0;180;" & vent & ";" & vent & ";" & pluie & ";0;0;0;N/A;;0;0;0;0;0;0;0;0" & vbCrLf
    End Function
    Shared Function Q(sql As String) As Object
        Using cn As New MySqlConnection(Cnx)
            cn.Open()
            Return New MySqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function
    ' Ce que fait le Load de formexe, sur un historique neuf et des tables vides
    Shared Function Prepare(texte As String) As String
        Dim f = IO.Path.GetTempFileName()
        IO.File.WriteAllText(f, texte)
        XNETDll.NomFich = f
        DB.db.I_drv = 1
        DB.db.ConnStr = Cnx
        DB.db.running = True
        Q("DELETE FROM archive; DELETE FROM minmax")
        Return f
    End Function

    <Fact>
    Sub Charge_Historique()
        ' En-tête et valeur illisible : lignes sautées, la suite est chargée et Timer2 repart
        Dim f = Prepare("Date;Heure" & vbCrLf & Ligne("1000", "5.3", "2.5", "12.3") & Ligne("1002", "abc", "3", "12.5") & Ligne("1005", "7.1", "3", "12.9") & Ligne("1010", "4", "3", "N/A"))
        XNETDll.Lit_Fichier()
        Assert.Equal(2L, Q("SELECT COUNT(*) FROM archive"))
        Assert.True(XNET2SQL.My.MyProject.Forms.formexe.Timer2.Enabled)
        Assert.Equal("255,0,9,202612151000,202612151100", Q("SELECT CONCAT_WS(',', archiveInterval, rain, windSpeed, recdate, recdateTZ) FROM archive ORDER BY packedTime LIMIT 1"))
        Assert.Equal("5,0.6", Q("SELECT CONCAT_WS(',', archiveInterval, rain) FROM archive ORDER BY packedTime LIMIT 1, 1"))
        Assert.Equal("5.3,7.1", Q("SELECT CONCAT_WS(',', tmin, tmax) FROM minmax WHERE jour = '20261215'"))
        ' Même fichier : rien de plus
        XNETDll.Lit_Fichier()
        Assert.Equal(2L, Q("SELECT COUNT(*) FROM archive"))
        ' Une ligne ajoutée : la précédente est chargée, total de pluie N/A gardé
        IO.File.AppendAllText(f, Ligne("1015", "6", "3", "13.4"))
        XNETDll.Lit_Fichier()
        Assert.Equal(3L, Q("SELECT COUNT(*) FROM archive"))
        Assert.Equal("12.9,0", Q("SELECT CONCAT_WS(',', rain_total, rain) FROM archive ORDER BY packedTime DESC LIMIT 1"))
        Assert.Equal("4,7.1", Q("SELECT CONCAT_WS(',', tmin, tmax) FROM minmax"))
    End Sub

    <Fact>
    Sub Arrets_Sans_Chargement()
        Prepare(Ligne("1000", "5.3", "2.5", "12.3") & Ligne("1005", "7.1", "3", "12.8"))
        DB.db.I_drv = 0
        XNETDll.Lit_Fichier()
        DB.db.I_drv = 1
        DB.db.running = False
        XNETDll.Lit_Fichier()
        Assert.Equal(0L, Q("SELECT COUNT(*) FROM archive"))
        ' Historique absent : un essai de copie, pas de boucle sans fin
        DB.db.running = True
        XNETDll.NomFich &= ".absent"
        Assert.True(Task.Run(AddressOf XNETDll.Lit_Fichier).Wait(10000))
        ' Une seule ligne : rien à charger, Timer2 repart
        Prepare(Ligne("1000", "5.3", "2.5", "12.3"))
        XNETDll.Lit_Fichier()
        Assert.True(XNET2SQL.My.MyProject.Forms.formexe.Timer2.Enabled)
    End Sub

    <Fact>
    Sub Conversions()
        Assert.Equal(86400UL, XNETDll.Dat2Ts("197001020000"))
        Assert.Equal("202612151030", XNETDll.Ts2DatTZ(XNETDll.Dat2TsTZ("202612151030")))
        Assert.Equal(XNETDll.Dat2Ts("202612150930"), XNETDll.Dat2TsTZ("202612151030"))
    End Sub

    <Fact>
    Sub History_Existe()
        Dim f = IO.Path.GetTempFileName()
        Assert.True(XNETDll.History_exists(f))
        Assert.Equal(IO.File.GetLastWriteTime(f), XNETDll.D_F)
    End Sub
End Class
