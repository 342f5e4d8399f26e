Namespace DB
    ' Couche données : MariaDB/MySQL par MySqlConnector, une connexion par appel
    Public Class db
        Public Structure _DATARECORD
            Public packedTime, recdate As Long
            Public recdateTZ As String
            Public archiveInterval As Byte
            Public barometer, sealevelpressure, insideTemp, insideHum, outsideTemp, outsideHum, prose, windchill, windDirection As Single
            Public hiWindSpeed, windSpeed, rain_total, rain, cloudbase, outheatindex, solarRad, UV As Single
            Public ch1temperature, ch1humidity, ch2temperature, ch2humidity, ch3temperature, ch3humidity As Single
        End Structure
        ' 1 : base MariaDB/MySQL ; 0 : pas de base
        Public Shared I_drv As Integer
        Public Shared running As Boolean
        Public Shared LastDBTstamp, TstampInit, DataRecordLive As Long
        Public Shared DataRecord, Old_datarecord As _DATARECORD
        Public Shared ConnStr As String

        ' Exécute sql, valeurs en paramètres @p0, @p1...
        Private Shared Function Exec(ByVal sql As String, ByVal ParamArray v() As Object) As Object
            Using cn As New MySqlConnection(ConnStr)
                cn.Open()
                Dim cmd As New MySqlCommand(sql, cn)
                For i As Integer = 0 To UBound(v)
                    cmd.Parameters.AddWithValue("@p" & i, v(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function
        ' Dernier packedTime de la base, 0 si vide
        Public Shared Sub TestTS1()
            TstampInit = Exec("SELECT IFNULL(MAX(packedTime), 0) FROM archive")
        End Sub
        ' Vent et pluie à une décimale, comme rain_total
        Public Shared Sub Calcul_standards()
            DataRecord.windSpeed = Math.Round(DataRecord.windSpeed, 1)
            DataRecord.hiWindSpeed = Math.Round(DataRecord.hiWindSpeed, 1)
            DataRecord.rain = Math.Round(DataRecord.rain, 1)
        End Sub
        ' Une ligne de archive : tous les champs de DataRecord
        Public Shared Sub scharge_DB()
            Dim noms As String = "", p As String = "", v As New List(Of Object)
            For Each f In GetType(_DATARECORD).GetFields()
                noms &= "," & f.Name
                p &= ",@p" & v.Count
                v.Add(f.GetValue(DataRecord))
            Next
            Exec("INSERT INTO archive (" & Mid(noms, 2) & ") VALUES (" & Mid(p, 2) & ")", v.ToArray)
        End Sub
        ' Min et max de outsideTemp du jour local (yyyyMMdd de recdateTZ)
        Public Shared Sub Traite_MinMax()
            Exec("INSERT INTO minmax (jour, tmin, tmax) VALUES (@p0, @p1, @p1) ON DUPLICATE KEY UPDATE tmin = LEAST(tmin, @p1), tmax = GREATEST(tmax, @p1)", DataRecord.recdateTZ.Substring(0, 8), DataRecord.outsideTemp)
        End Sub
        ' Le total de pluie du suivant se calcule sur cet enregistrement
        Public Shared Sub FinCharge()
            Old_datarecord = DataRecord
        End Sub
    End Class
End Namespace
