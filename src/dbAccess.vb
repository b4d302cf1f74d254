Imports System.Data.SqlClient
Public Class dbAccess
    ''' <summary>
    ''' Created on the first Connect and reused afterwards; every query method runs on it, so
    ''' Connect must have been called first.
    ''' </summary>
    Private _cn As SqlConnection = Nothing
    ''' <summary>
    ''' Cleaned company name that scopes the read queries; the Update methods and GetEmailContacts
    ''' take their company as an argument instead.
    ''' </summary>
    Private _company As String


    Public Sub New(ByVal bConnect As Boolean, company As String)
        _company = kmtWebUtils.CleanCompanyName(company)
        If bConnect Then Connect()
    End Sub

    Public Sub Connect()
        ' Open throws if the connection is already open, so call Disconnect before connecting
        ' again.
        If _cn Is Nothing Then _cn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("garrivia").ConnectionString)
        _cn.Open()
    End Sub

    Public Sub Disconnect()
        ' Errors while closing are swallowed, and calling this before Connect does nothing.
        Try
            If _cn Is Nothing Then Return
            If _cn.State = ConnectionState.Open Then
                _cn.Close()
            End If
        Catch
        End Try
    End Sub

    Public Function GetTotals(sGroupBy As String, period As String) As List(Of dbRow)
        Dim dtFrom, dtTo As Date
        Dim oReader As SqlDataReader
        Dim oCommand As SqlCommand
        ' Periods other than the four named ones cover everything from the fixed start date below
        ' through the end of today.
        If period = "today" Then
            dtFrom = Date.Today
            dtTo = dtFrom.AddDays(1)
        ElseIf period = "yesterday" Then
            dtFrom = Date.Today.AddDays(-1)
            dtTo = dtFrom.AddDays(1)
        ElseIf period = "thisweek" Then
            ' (DayOfWeek + 6) Mod 7 counts days since Monday: a Wednesday (3) gives 2 and a Sunday
            ' (0) gives 6, so the range runs from Monday midnight to the next Monday midnight.
            dtFrom = Date.Today.AddDays(-((Now.DayOfWeek + 6) Mod 7))
            dtTo = dtFrom.AddDays(7)
        ElseIf period = "lastweek" Then
            ' Adding 7 more days moves back to the previous week's Monday, e.g. 9 days back on a
            ' Wednesday.
            dtFrom = Date.Today.AddDays(-((Now.DayOfWeek + 6) Mod 7 + 7))
            dtTo = dtFrom.AddDays(7)
        Else
            dtFrom = DateSerial(2014, 1, 1)
            dtTo = Date.Today.AddDays(1)
        End If

        Dim sUserQuery As String = ""
        If sGroupBy = "user" Then
            sUserQuery = "SELECT username,sum(capcount) from tblMetrics"
            ' BETWEEN includes both ends, so a row stamped exactly at dtTo midnight falls in this
            ' period and in the one that starts there.
            sUserQuery = sUserQuery & " WHERE company=@company and captureddate BETWEEN " & sqldate(dtFrom) & " and " & sqldate(dtTo)
            sUserQuery = sUserQuery & " GROUP BY username"
            sUserQuery = sUserQuery & " ORDER BY username"
        Else
            sUserQuery = "SELECT feature,sum(capcount) from tblMetrics"
            sUserQuery = sUserQuery & " WHERE company=@company and captureddate BETWEEN " & sqldate(dtFrom) & " and " & sqldate(dtTo)
            sUserQuery = sUserQuery & " GROUP BY feature"
            ' Features are listed by total, largest first, while users above are listed by name.
            sUserQuery = sUserQuery & " ORDER BY sum(capcount) desc"
        End If

        oCommand = New SqlCommand(sUserQuery, _cn)
        oCommand.Parameters.AddWithValue("@company", _company)
        oReader = oCommand.ExecuteReader()
        Dim list As New List(Of dbRow)
        While oReader.Read

            ' Each row is the group name and its summed count, both as strings.
            list.Add(New dbRow(oReader.Item(0).ToString, oReader.Item(1).ToString))

        End While
        oReader.Close()
        Return list
    End Function


    Private Function sqldate(d As Date) As String
        ' Dates are inlined as quoted literals in 24-hour year-month-day form rather than passed
        ' as parameters.
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function

    Public Function GetUserLocations() As List(Of dbRow)
        Dim dtFrom As Date
        Dim oReader As SqlDataReader
        Dim oCommand As SqlCommand
        Dim dsTimehorizon As New TimeSpan(72, 0, 0)
        ' Counted back from midnight today, so the window is 72 hours plus the time elapsed today,
        ' e.g. 90 hours at 18:00.
        dtFrom = Date.Today.Subtract(dsTimehorizon)
        Dim sUserQuery As String = "SELECT lat,lng,username FROM tblLocations WHERE company=@company and gpstime > " & sqldate(dtFrom)
        Dim users As New List(Of dbRow)
        oCommand = New SqlCommand(sUserQuery, _cn)
        oCommand.Parameters.AddWithValue("@company", _company)
        oReader = oCommand.ExecuteReader()
        While oReader.Read
            users.Add(New dbRow(oReader.Item(0).ToString, oReader.Item(1).ToString, oReader.Item(2).ToString))
        End While
        oReader.Close()
        Return users
    End Function

    ''' <summary>
    ''' Only updates an existing row, such as one created by UpdateAsset, and returns True whether
    ''' or not anything changed.
    ''' </summary>
    Public Function UpdateLatestLocation(company As String, device As String, user As String, lat As Double, lng As Double, GPSDateTime As Date) As Boolean

        ' A latitude of exactly zero is treated as no fix and skipped.
        If lat <> 0 Then
            Dim oCommand As SqlCommand
            Dim sSQL As String

            sSQL = "UPDATE tblLocations SET lat=" & lat.ToString("0.000000") & ",lng=" & lng.ToString("0.000000") & ",gpstime=" & sqldate(GPSDateTime)
            ' A null stored time counts as 1970, so the row only moves forward and a late-arriving
            ' older fix leaves a newer one in place.
            sSQL &= " WHERE company=@company and deviceid=@device and isnull(gpstime,'1970-1-1')<" & sqldate(GPSDateTime)
            oCommand = New SqlCommand(sSQL, _cn)
            oCommand.Parameters.AddWithValue("@company", If(company, ""))
            oCommand.Parameters.AddWithValue("@device", If(device, ""))
            oCommand.ExecuteNonQuery()
        End If
        Return True
    End Function

    Public Function UpdateAsset(company As String, device As String, user As String, ver As String) As Boolean
        Dim oCommand As SqlCommand
        Dim iRowsAffected As Integer
        Dim sSQL As String

        sSQL = "UPDATE tblLocations SET username=@user,lastcomsreceived=" & sqldate(Now) & ",mobileappver=@ver"
        sSQL &= " WHERE company=@company and deviceid=@device"
        oCommand = New SqlCommand(sSQL, _cn)
        oCommand.Parameters.AddWithValue("@user", If(user, ""))
        oCommand.Parameters.AddWithValue("@ver", If(ver, ""))
        oCommand.Parameters.AddWithValue("@company", If(company, ""))
        oCommand.Parameters.AddWithValue("@device", If(device, ""))
        iRowsAffected = oCommand.ExecuteNonQuery()
        ' No row for this company and device yet, so the same command, with its parameters still
        ' bound, is rerun as an insert.
        If iRowsAffected = 0 Then           'for new asset 
            sSQL = "INSERT INTO tblLocations (company,deviceid,username,lastcomsreceived,mobileappver) VALUES (@company,@device,@user," & sqldate(Now) & ",@ver)"
            oCommand.CommandText = sSQL
            iRowsAffected = oCommand.ExecuteNonQuery()
            If iRowsAffected = 0 Then Return False
        End If

        Return True
    End Function

    Public Function UpdateMetrics(company As String, device As String, user As String, sfeature As String, iCount As Integer, gpsdateTime As Date) As Boolean

        Dim oCommand As SqlCommand
        Dim iRowsAffected As Integer
        Dim sSQL As String
        sSQL = "INSERT INTO tblMetrics (company,deviceid,username,feature,capcount,captureddate)"
        sSQL = sSQL & " VALUES (@company,@device,@user,@feature," & iCount & "," & sqldate(gpsdateTime) & ")"
        oCommand = New SqlCommand(sSQL, _cn)
        oCommand.Parameters.AddWithValue("@company", If(company, ""))
        oCommand.Parameters.AddWithValue("@device", If(device, ""))
        oCommand.Parameters.AddWithValue("@user", If(user, ""))
        oCommand.Parameters.AddWithValue("@feature", If(sfeature, ""))
        iRowsAffected = oCommand.ExecuteNonQuery()
        If iRowsAffected <> 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns the first column of the first row as a string, or an empty string when there is no
    ''' row; a NULL such as an empty SUM also gives an empty string.
    ''' </summary>
    Private Function QuickQuery(sSQL As String, ParamArray params As SqlParameter()) As String
        Dim oCommand As New SqlCommand(sSQL, _cn)
        oCommand.Parameters.AddRange(params)
        Dim reader As SqlDataReader = oCommand.ExecuteReader()
        If Not reader.Read Then
            reader.Close()
            Return ""
        End If
        QuickQuery = reader.Item(0).ToString
        reader.Close()
    End Function

    Private Function GetDeviceUtilisation(deviceid As String) As Double

        Dim iTotalCaptures As Integer
        ' Both queries match the device ID across all companies.
        iTotalCaptures = kmtUtils.ToInt(QuickQuery("SELECT SUM(capcount) from tblMetrics WHERE deviceid=@deviceid", New SqlParameter("@deviceid", If(deviceid, ""))))
        Dim dtEarliest As Date = kmtUtils.ToDate(QuickQuery("SELECT MIN(captureddate) from tblMetrics WHERE deviceid=@deviceid", New SqlParameter("@deviceid", If(deviceid, ""))))
        ' Whole days since the first capture, rounded; e.g. 300 captures with the earliest 9.6
        ' days ago gives 10 days and 30 per day.
        Dim iNumDays As Double = Math.Round(DateTime.Now.Subtract(dtEarliest).TotalDays)
        ' Avoids dividing by zero when the first capture is under half a day old or in the future.
        If iNumDays <= 0 Then iNumDays = 1
        Return iTotalCaptures / iNumDays
    End Function

    Private Function NicelyFormattedTimespan(ts As TimeSpan) As String
        ' ToString("0") rounds, so 90 minutes gives "90mins", 5 hours "5hrs" and 72 hours "3days".
        If ts.TotalHours < 2 Then Return ts.TotalMinutes.ToString("0") & "mins"
        If ts.TotalHours < 48 Then Return ts.TotalHours.ToString("0") & "hrs"
        Return ts.TotalDays.ToString("0") & "days"
    End Function

    Public Function GetUtilisations() As List(Of dbRow)
        Dim oReader As SqlDataReader
        Dim oCommand As SqlCommand
        Dim sUserQuery As String = "SELECT deviceid,username,lastcomsreceived,mobileappver from tblLocations WHERE company=@company"
        Dim list As New List(Of dbRow)
        Dim dt As Date
        oCommand = New SqlCommand(sUserQuery, _cn)
        oCommand.Parameters.AddWithValue("@company", _company)
        oReader = oCommand.ExecuteReader()
        While oReader.Read
            dt = kmtUtils.ToDate(oReader.Item(2).ToString)
            Dim sAge As String = NicelyFormattedTimespan(DateTime.Now.Subtract(dt))
            ' Items are device ID, username, time since last contact, utilisation placeholder and
            ' app version; the placeholder is filled in below.
            list.Add(New dbRow(oReader.Item(0).ToString, oReader.Item(1).ToString, sAge, "pts/day", oReader.Item(3).ToString))
        End While
        ' The reader is closed before GetDeviceUtilisation runs its own queries on the same
        ' connection, hence the second pass.
        oReader.Close()
        For Each row As dbRow In list
            ' The Double result is rounded to a whole number here.
            Dim iUtil As Integer = GetDeviceUtilisation(row.dbItems(0))
            row.dbItems(3) = iUtil.ToString & "pts/day"
        Next
        Return list
    End Function

    Public Function GetTotalProgress(sReportingPeriod As String) As List(Of dbRow)
        Dim d1 As Date = kmtUtils.ToDate(QuickQuery("SELECT MIN(captureddate) from tblMetrics WHERE company=@company", New SqlParameter("@company", _company)))


        Dim iWeekCount As Integer
        ' Steps back to the Sunday of the first capture's week, keeping its time of day, so week
        ' boundaries fall at that time rather than midnight.
        Dim dtStartOfWeek As Date = d1.AddDays(-d1.DayOfWeek)
        Dim sSQL As String

        Dim list As New List(Of dbRow)
        iWeekCount = 0

        Dim dtTo As Date = Date.Now.AddDays(7)
        Do
            sSQL = "SELECT sum(capcount) from tblMetrics WHERE company=@company and captureddate BETWEEN " & sqldate(dtStartOfWeek) & " and " & sqldate(dtStartOfWeek.AddDays(7))
            ' Each row pairs the week label with the running total before that week's captures are
            ' added, so the first row is always 0.
            list.Add(New dbRow(dtStartOfWeek.ToString("ddMMM"), iWeekCount.ToString))
            iWeekCount += kmtUtils.ToInt(QuickQuery(sSQL, New SqlParameter("@company", _company)))
            dtStartOfWeek = dtStartOfWeek.AddDays(7)
        Loop While dtStartOfWeek < dtTo
        Return list
    End Function


    Public Function GetEmailContacts(sCompany As String) As String
        ' Looks up the given company rather than the one passed to the constructor.
        Return QuickQuery("SELECT emaillist FROM tblCompany WHERE company=@company", New SqlParameter("@company", If(sCompany, "")))
    End Function

    ''' <summary>
    ''' A row of string values kept in argument order; dbItems is public and GetUtilisations
    ''' overwrites one entry in place.
    ''' </summary>
    Public Class dbRow
        Public dbItems As New List(Of String)

        Public Sub New(ParamArray args As String())
            Dim i As Integer
            For i = 0 To UBound(args)
                dbItems.Add(args(i))
            Next
        End Sub


    End Class

End Class
