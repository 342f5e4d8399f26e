' Reads a weather history file of semicolon-separated lines, turns each new record into a
' DB.db._DATARECORD and passes it to DB.db for processing and to formexe for display. Lit_Fichier,
' run from formexe's Timer2, first copies NomFich to METEO_COPY with copy_Fichier, checks the copy
' through History_exists and Date_fichier, and parses it only when its write time has changed.
' Records are loaded in order, starting at formexe.LigneNr, and each loaded record moves
' DB.db.LastDBTstamp forward, so the next record's interval is measured from it. The date helpers
' convert 12-character yyyyMMddHHmm strings to seconds since the 1970 epoch and back, and the
' module declares the Win32 time zone structures and call.
Imports System.Runtime.InteropServices

Public Class XNETDll
    ' Appel classe
    Public Shared DataRecord As DB.db._DATARECORD
    ' last TimeStamp
    Public Shared lastTimestamp, NomFich As String
    Public Shared LastFichRecTZ, LastFichTstamp, LastDBTZ, LastDBTstamp, lastTimestampUnix As ULong
    Private Shared NumOfRows As Integer
    Public Shared D_F As Date
    Public Shared F_S As System.IO.FileStream
    ''' <summary>
    ''' FDate holds the copy's last write time, and OldFDate keeps the value from the previous call
    ''' so an unchanged file is not parsed twice.
    ''' </summary>
    Public Shared FDate, OldFDate As Date
    ''' <summary>
    ''' Blocks the calling thread for the given milliseconds; used for the one-second waits between
    ''' file retries.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    '
    Public Shared Function Dat2Ts(ByRef Recdate As String) As ULong
        Dim Epoque As Date = New System.DateTime(1970, 1, 1, 0, 0, 0)
        Dim d_Date As New DateTime
        d_Date = New DateTime(Recdate.Substring(0, 4), Recdate.Substring(4, 2), Recdate.Substring(6, 2), Recdate.Substring(8, 2), Recdate.Substring(10, 2), 0)
        Return CULng(DateAndTime.DateDiff("s", Epoque, d_Date))
    End Function
    ''' <summary>
    ''' Adds the seconds to an unspecified-kind epoch; ToLocalTime treats that value as UTC, so the
    ''' local clock time is returned as yyyyMMddHHmm.
    ''' </summary>
    Public Shared Function Ts2DatTZ(ByRef _UnixTimeStamp As ULong) As String
        'Unix timestamp is seconds past epoch
        Dim dtDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        dtDateTime = dtDateTime.AddSeconds(_UnixTimeStamp).ToLocalTime()
        Return Format(dtDateTime, "yyyyMMddHHmm")
    End Function
    ''' <summary>
    ''' ToUniversalTime treats the unspecified-kind value as local time, so the string is read as
    ''' local and the UTC seconds since 1970 are returned.
    ''' </summary>
    Public Shared Function Dat2TsTZ(ByRef Recdate As String) As ULong
        Dim INIT As DateTime
        Dim Epoque As DateTime
        INIT = New System.DateTime(Recdate.Substring(0, 4), Recdate.Substring(4, 2), Recdate.Substring(6, 2), Recdate.Substring(8, 2), Recdate.Substring(10, 2), 0).ToUniversalTime()
        Epoque = New DateTime(1970, 1, 1, 0, 0, 0)
        Return CULng(DateAndTime.DateDiff("s", Epoque, INIT))
    End Function
    ''' <summary>
    ''' One try per tick of Timer2: a failure is logged, and the next tick tries again.
    ''' </summary>
    Private Shared Sub copy_Fichier()
        Dim retry As Boolean = True
        While retry = True
            Try
                ' The old copy is deleted and CopyFile also overwrites, so only the fresh copy
                ' remains; any exception, such as a locked source, is logged with the source name.
                If My.Computer.FileSystem.FileExists(METEO_COPY) Then
                    Kill(METEO_COPY)
                End If
                My.Computer.FileSystem.CopyFile(NomFich, METEO_COPY, True)
                retry = False
            Catch ex As Exception
                formexe.log(Now & " " & NomFich & " : " & ex.Message)
                retry = False
            End Try
            Application.DoEvents()
        End While
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order: refresh the DB timestamp, copy, check the copy, stop if it is
    ''' unchanged, read all lines, then load each record newer than the database.
    ''' </summary>
    Public Shared Sub Lit_Fichier()

        If DB.db.I_drv = Nothing Then Exit Sub
        Call DB.db.TestTS1()
        ' Only records after the timestamp that DB.db holds after TestTS1 pass the checks below.
        DB.db.LastDBTstamp = DB.db.TstampInit

        copy_Fichier()

        ' When the copy cannot be read, History_exists clears DB.db.running, so the running test
        ' below also stops.
        If Not History_exists(METEO_COPY) Then Exit Sub

        If DB.db.running = False Then Exit Sub
        ' On ouvre le fichier
        Dim FS_in As System.IO.FileStream = Nothing
        Dim NLine() As String

        Try
            'On teste la date de modif
            FDate = IO.File.GetLastWriteTime(METEO_COPY)
            If FDate = OldFDate Then Exit Sub
            OldFDate = FDate
            ' Timer2 is stopped while records are loaded. The exits below start it again, except
            ' those that keep LigneNr.
            formexe.Timer2.Stop()
            FS_in = New System.IO.FileStream(METEO_COPY, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(FS_in)
            ' The whole file is split on CRLF, so a file that ends with CRLF gives an empty last
            ' element.
            NLine = Split(reader.ReadToEnd, vbCrLf)
            'On ferme le fichier

            reader.Close()
        Catch ex As Exception
            formexe.log(Now & " " & NomFich & " occupé")
            Try
                ' FS_in is still Nothing if the stream constructor failed, so Dispose has its own
                ' Try.
                FS_in.Dispose()
            Catch ex2 As Exception
            End Try
            formexe.Timer2.Start()
            Exit Sub
        End Try
        FS_in.Dispose()

        Dim Record, Sep As String
        'On lit toutes les lignes COMPLETES
        Dim i, j As Integer

        Sep = ";"
        i = UBound(NLine)
        Dim FichRecdate, FichTstamp As ULong
        ' Without a readable last record (empty file, one line, header), nothing is loaded and
        ' Timer2 starts again.
        Try
        ' On teste SI !
        Record = NLine(i - 2)
        Dim Data() As String
        Data = Split(Record, Sep)
        'Ds un historic, date et heure sont en Fuseau horaire UT (GMT)

        FichRecdate = (Data(0) & Data(1)).Substring(0, 12)
        FichTstamp = Dat2Ts(FichRecdate)
        Catch ex As Exception
            formexe.log(Now & " " & NomFich & " : " & ex.Message)
            formexe.Timer2.Start()
            Exit Sub
        End Try

        ' If the database is already at or past the file's last complete record, there is nothing
        ' new to load.
        If DB.db.LastDBTstamp >= FichTstamp Then
            formexe.Timer2.Start()
            Exit Sub
        End If


        ' LigneNr holds the line where a stopped run left off; the loop resumes there and uses the
        ' same i - 2 bound as the check above.
        Dim idDat As Integer = formexe.LigneNr
        For j = idDat To i - 2


            DataRecord = New DB.db._DATARECORD
            Try


                Record = NLine(j)
                Dim Val_Record() As String = Split(Record, Sep)
                ' Fields 0 to 27 must exist, and a shorter line throws here and is logged and
                ' skipped by the outer Catch. "N/A" and empty values become "0", and points become
                ' commas for the culture-dependent conversions that follow.
                For id As Integer = 0 To 27
                    If Val_Record(id) = "N/A" Or Val_Record(id) = "" Then
                        Val_Record(id) = "0"
                    End If
                    Val_Record(id) = Val_Record(id).Replace(".", ",")
                Next
                DataRecord.recdate = CULng((Val_Record(0) & Val_Record(1)).Substring(0, 12))

                ' packedTime holds the record's seconds since 1970 with no zone shift, and
                ' recdateTZ below holds its local clock time.
                DataRecord.packedTime = Dat2Ts(DataRecord.recdate)

                'Traitement TimeZone
                DataRecord.recdateTZ = Ts2DatTZ(DataRecord.packedTime)
                'End Traitement TimeZone

                If DB.db.LastDBTstamp < FichTstamp Then
                    ' The second difference divided by 60 gives minutes, rounded to even on
                    ' conversion to Long: 90 s gives 1.5, which becomes 2, and 150 s gives 2.5,
                    ' which also becomes 2. Records that are not later than LastDBTstamp are not
                    ' loaded.
                    Dim deltaTime As Long = (DataRecord.packedTime - DB.db.LastDBTstamp) / 60

                    If deltaTime > 0 And Not Val_Record(3) = "" Then
                        ' A long gap after the last stored record is stored as 255 minutes.
                        If deltaTime > 255 Then
                            deltaTime = 255
                        End If
                        DataRecord.archiveInterval = deltaTime
                        DB.db.DataRecordLive = DataRecord.packedTime

                        Try
                            DataRecord.sealevelpressure = Val_Record(3)
                            DataRecord.barometer = Val_Record(2)
                            DataRecord.insideTemp = Val_Record(4)
                            DataRecord.insideHum = Val_Record(5)
                            DataRecord.outsideTemp = Val_Record(7)
                            DataRecord.outsideHum = Val_Record(8)
                            DataRecord.prose = Val_Record(9)
                            DataRecord.windchill = Val_Record(10)
                            DataRecord.windDirection = Val_Record(11)
                            DataRecord.hiWindSpeed = CSng(Val_Record(12)) * 3.6
                            DataRecord.windSpeed = CSng(Val_Record(13)) * 3.6
                            ' rain_total is the file's running rain counter, rounded to one
                            ' decimal.
                            DataRecord.rain_total = Math.Round(CSng(Val_Record(14)), 1)
                            DataRecord.cloudbase = Val_Record(18)
                            DataRecord.outheatindex = Val_Record(19)
                            DataRecord.solarRad = Val_Record(20)
                            DataRecord.UV = Val_Record(21)
                            DataRecord.ch1temperature = Val_Record(22)
                            DataRecord.ch1humidity = Val_Record(23)
                            DataRecord.ch2temperature = Val_Record(24)
                            DataRecord.ch2humidity = Val_Record(25)
                            DataRecord.ch3temperature = Val_Record(26)
                            DataRecord.ch3humidity = Val_Record(27)
                        Catch ex As Exception
                            Throw
                        End Try

                        ' A zero counter counts as missing and takes the previous total, which
                        ' gives zero rain. Otherwise rain is the rise over the previous total, so
                        ' 12.4 then 12.9 gives about 0.5. A previous total of 0 is first set to
                        ' the new value, so the first reading gives zero, and a lower or equal
                        ' total also gives zero.
                        If DataRecord.rain_total = 0.0F Then DataRecord.rain_total = DB.db.Old_datarecord.rain_total
                        If DataRecord.rain_total > DB.db.Old_datarecord.rain_total Then
                            If DB.db.Old_datarecord.rain_total = 0.0F Then DB.db.Old_datarecord.rain_total = DataRecord.rain_total
                            ' Cumul pluie
                            DataRecord.rain = DataRecord.rain_total - DB.db.Old_datarecord.rain_total
                        Else
                            'Pluie ou déversement
                            DataRecord.rain = 0.0F
                        End If
                        If DataRecord.rain < 0.0F Then DataRecord.rain = 0.0F
                        ' DB.db.DataRecord must be set before the calls below, which work from it
                        ' in this order.
                        DB.db.DataRecord = DataRecord
                        ' On calcule les valeurs et les calage standards
                        Call DB.db.Calcul_standards()
                        ' Chargement dans les variables courantes
                        DB.db.scharge_DB()
                        'Calcul min max
                        DB.db.Traite_MinMax()
                        'Fin charge DB
                        DB.db.FinCharge()
                        ' Moving LastDBTstamp to this record makes the next record's deltaTime the
                        ' gap between consecutive records.
                        DB.db.TstampInit = DataRecord.packedTime
                        DB.db.LastDBTstamp = DataRecord.packedTime
                        formexe.MaJ_TexF(FDate.ToString)
                        formexe.MaJ_textB()
                        formexe.Affiche_Data()
                        DB.db.TstampInit = DB.db.DataRecord.packedTime
                        DB.db.LastDBTstamp = DataRecord.packedTime
                        ' If the database stops during the load, LigneNr keeps this line and
                        ' Timer2 stays stopped, so a later run resumes from this line.
                        If DB.db.running = False Then formexe.LigneNr = j : Exit Sub
                    Else
                    End If
                End If

            Catch ex As Exception
                formexe.log(Now & " Line " & j & " is not valid and will be skipped: " & ex.Message)
                If DB.db.running = False Then formexe.LigneNr = j : Exit Sub
            End Try
        Next
        ' Reached after the last record, so Timer2 goes back to polling.
        formexe.Timer2.Start()
    End Sub
    ''' <summary>
    ''' Reads the string as local time, converts it to UTC, and returns the seconds since 1970 as a
    ''' Long, with the Seconds part of the current zone's offset added.
    ''' </summary>
    Private Shared Function DatUTC2TS(ByVal recdate As String) As Long
        Dim D_T = New DateTime(recdate.Substring(0, 4), recdate.Substring(4, 2), recdate.Substring(6, 2), recdate.Substring(8, 2), recdate.Substring(10, 2), 0).ToUniversalTime()
        Dim tz As TimeZone = TimeZone.CurrentTimeZone
        Dim D_Decal As TimeSpan = tz.GetUtcOffset(D_T)
        Dim Epoque As DateTime = New DateTime(1970, 1, 1)
        Dim TS_L = D_T - Epoque
        Dim TimeS As Double = TS_L.TotalSeconds + D_Decal.Seconds
        Return TimeS
    End Function
    '
    Private Shared Function TS2Dat(ByVal TS As ULong) As String

        Dim Epoch_Time = New DateTime(1970, 1, 1)
        Dim D_T = Epoch_Time.AddSeconds(TS)
        Return (D_T.ToString("yyyyMMddHHmm"))
    End Function
    ''' <summary>
    ''' Opens the file into the shared F_S. After a first failure, it tries up to five more times
    ''' one second apart, then shows a Yes/No box and returns False.
    ''' </summary>
    Private Shared Function Ouvre_histoX(ByVal fichier As String) As Boolean
        F_S = Nothing
        Try
            F_S = System.IO.File.Open(fichier, System.IO.FileMode.Open)
            Return True
        Catch ex As Exception
            Dim i As Short
            Dim rep As MsgBoxResult
            For i = 1 To 5
                Try
                    F_S = System.IO.File.Open(fichier, System.IO.FileMode.Open)
                    Return True

                Catch ex1 As Exception
                    Sleep(1000)
                End Try
            Next i
            ' The loop ends without returning only when every try has failed, which leaves i at 6.
            If i > 5 Then
                rep = MsgBox("Problème : " & vbCr & "Le fichier est indisponible après 5 essais" & vbCr & "Vous pouvez choisir un autre fichier" & vbCr & " voulez-vous continuer ?", MsgBoxStyle.YesNo, "Problème sur " & fichier & "  :")
                If True Then
                    Return False
                End If
                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Clears the shared D_F, then checks the file through Date_fichier; on failure it clears
    ''' DB.db.running and logs, which makes Lit_Fichier stop at its running test.
    ''' </summary>
    Public Shared Function History_exists(ByVal NomFich As String) As Boolean
        History_exists = False
        D_F = Nothing
        Try
            If Date_fichier(NomFich) = False Then
                DB.db.running = False
                Call formexe.log("Fichier " & NomFich & "inaccessible !" & vbCr)
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Tries up to five times, one second apart, to store the file's last write time in the shared
    ''' XNETDll.D_F; the local D_F shadows that field, which is why the name is qualified.
    ''' </summary>
    Public Shared Function Date_fichier(ByVal NomFich As String) As Boolean
        Date_fichier = False
        For i As Short = 1 To 5
            Try
                Dim D_F = New IO.FileInfo(NomFich)
                XNETDll.D_F = D_F.LastWriteTime
                Return True
            Catch ex As Exception
                Sleep(1000)
            End Try
        Next i
        Date_fichier = False : Exit Function
    End Function
End Class

''' <summary>
''' The structures mirror the native layout, so GetTimeZoneInformation can fill them by reference.
''' </summary>
Module getTimeZoneTest

    ''' <summary>
    ''' Field order and the 16-bit sizes follow the native SYSTEMTIME; VB structures are laid out
    ''' sequentially by default.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As UShort
        Public wMonth As UShort
        Public wDayOfWeek As UShort
        Public wDay As UShort
        Public wHour As UShort
        Public wMinute As UShort
        Public wSecond As UShort
        Public wMilliseconds As UShort
    End Structure


    ''' <summary>
    ''' Unicode with 32-character inline name buffers matches the wide native layout that the Auto
    ''' declaration below binds to on Windows.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure TIME_ZONE_INFORMATION
        <MarshalAs(UnmanagedType.I4)>
        Public Bias As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public StandardName As String
        Public StandardDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)>
        Public StandardBias As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public DaylightName As String
        Public DaylightDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)>
        Public DaylightBias As Integer
    End Structure

    ''' <summary>
    ''' Fills the structure passed by reference and returns the API's zone status code; SetLastError
    ''' keeps the Win32 error for Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function GetTimeZoneInformation(ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As UInteger

    End Function
End Module
