Imports System.Web.Mvc   ' needed for JsonResult, etc.

''' <summary>
''' MVC controller with two groups of actions. The KMOBILE actions take device reports as request
''' values, log them to text files, write to the database and reply with a MessageResponse as JSON.
''' The chart actions read the company from a session file, query the database and hand-build Google
''' Charts DataTable JSON strings.
''' </summary>
Public Class TrackerController
    Inherits System.Web.Mvc.Controller


    ''' <summary>
    ''' Writes each call to its own file named by the current tick count, so lines are never
    ''' appended together. If the write throws for any reason, the catch creates the folder and that
    ''' line is not retried.
    ''' </summary>
    Private Sub AppendLog(ByVal sLine As String)
        Try
            Dim sFile As String = "c:\temp\gartedorHorseData\" & Now.Ticks.ToString & ".txt"
            IO.File.WriteAllText(sFile, sLine)
        Catch
            IO.Directory.CreateDirectory("c:\temp\gartedorHorseData")
        End Try
    End Sub

    ''' <summary>
    ''' Appends to one DailyLog.txt in a folder named by day of month and short month name, so the
    ''' same day in different years shares a file. A failed append creates the folder, and the line
    ''' is not retried.
    ''' </summary>
    Private Sub AppendTrackLog(ByVal sLine As String)
        Dim sFolder As String = "c:\temp\gartedorHorseData\" & Date.Now.ToString("ddMMM")
        Try
            Dim sFile As String = sFolder & "\DailyLog.txt"
            IO.File.AppendAllText(sFile, sLine & vbCrLf)
        Catch
            IO.Directory.CreateDirectory(sFolder)
        End Try
    End Sub


#Region "KMOBILE"


    ''' <summary>
    ''' Records a position report in both logs and always replies OK with the caller's msgId;
    ''' nothing is written to the database.
    ''' </summary>
    Function HorsePosition(ByVal user As String, ByVal msgId As String, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal v As Double, ByVal a As Double, ByVal dtGPSDateTime As DateTime) As JsonResult
        Dim response As New MessageResponse
        response.msgId = msgId
        response.status = "OK"

        Dim sLine As String
        sLine = user & "," & x & "," & y & ","
        AppendLog(sLine)

        ' The track line order is x, y, z, a, v (a comes before v), then server time, an empty
        ' field, GPS time and user.
        sLine = x & "," & y & "," & z & "," & a & "," & v & "," & Now.ToString & ",," & dtGPSDateTime.ToString & "," & user
        AppendTrackLog(sLine)

        Dim jData = Json(response)
        ' MVC refuses to return JSON to GET requests by default; AllowGet lets devices call this
        ' action with a plain GET.
        jData.JsonRequestBehavior = JsonRequestBehavior.AllowGet
        Return jData
    End Function

    ''' <summary>
    ''' Uses the same daily folder scheme as AppendTrackLog, but under k-weblogs; both the update
    ''' and alert actions write here.
    ''' </summary>
    Private Sub AppendKlog(ByVal sLine As String)
        Dim sFolder As String = "c:\temp\k-weblogs\" & Date.Now.ToString("ddMMM")
        Try
            Dim sFile As String = sFolder & "\DailyLog.txt"
            IO.File.AppendAllText(sFile, sLine & vbCrLf)
        Catch
            IO.Directory.CreateDirectory(sFolder)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a device update. The raw report is logged first, then the asset is updated, and the
    ''' location and payload metrics are stored only if that update reports success. The reply
    ''' status becomes FAIL when the asset update fails.
    ''' </summary>
    Function kmobileUpdate(ByVal msgId As String, ByVal company As String, ByVal device As String, ByVal user As String, _
                               ByVal lat As Double, ByVal lng As Double, ByVal GPSDateTime As DateTime, _
                               Optional ByVal ver As String = "", Optional ByVal payload As String = "") As JsonResult
        Dim response As New MessageResponse
        response.msgId = msgId
        response.status = "OK"

        Dim sLine As String
        sLine = company & "," & device & "," & user & "," & lat & "," & lng & ",dt=" & GPSDateTime.ToString & ",p=" & payload & ",v=" & ver
        AppendKlog(sLine)

        ' One database object serves every call in this action and is disconnected before the
        ' reply is built, on both the success and failure paths.
        Dim dtb As New dbAccess(True, company)
        Dim success As Boolean
        success = dtb.UpdateAsset(company, device, user, ver)

        If success Then
            dtb.UpdateLatestLocation(company, device, user, lat, lng, GPSDateTime)

            ' Each field name extracted from payload becomes a metric title. Its value passes
            ' through ToInt and is stored only when above zero, so zero or negative counts add no
            ' metric.
            If payload <> "" Then
                For Each sTitle As String In kmtUtils.ExtractJSONFieldNames(payload)
                    Dim iVal As Integer
                    iVal = kmtUtils.ToInt(kmtUtils.ExtractJSONfield(sTitle, payload))
                    If iVal > 0 Then
                        dtb.UpdateMetrics(company, device, user, sTitle, iVal, GPSDateTime)
                    End If
                Next
            End If

        End If

        dtb.Disconnect()

        If Not success Then
            response.status = "FAIL"
        End If

        Dim jData = Json(response)
        jData.JsonRequestBehavior = JsonRequestBehavior.AllowGet
        Return jData

    End Function


    ''' <summary>
    ''' Builds the assistance email. Every !LAT and !LNG placeholder in the map template, at both
    ''' the centre and the marker, is replaced with a six-decimal coordinate; for example, 51.5
    ''' becomes 51.500000.
    ''' </summary>
    Private Sub SendAlertEmail(ByVal sEmailGroup As String, ByVal user As String, ByVal lat As Double, ByVal lng As Double, ByVal GPSDateTime As DateTime)
        Dim sMap As String = "http://maps.google.com/maps/api/staticmap?center=!LAT,!LNG&zoom=12&size=600x600&mobile=true&sensor=false&markers=!LAT,!LNG|color:orange"
        sMap = sMap.Replace("!LAT", lat.ToString("0.000000"))
        sMap = sMap.Replace("!LNG", lng.ToString("0.000000"))
        Dim sMsg As String
        sMsg = "A k-mobile field worker has requested call back assistance" & Environment.NewLine & Environment.NewLine

        sMsg &= "User:" & user & Environment.NewLine
        sMsg &= "Time:" & kmtUtils.StandardDate(GPSDateTime, True) & Environment.NewLine & Environment.NewLine

        ' A latitude of exactly zero is taken as having no known fix, so the map link is left out;
        ' longitude is not checked.
        If lat <> 0 Then
            sMsg &= "The last known location for this user can be viewed here:" & Environment.NewLine & sMap
        End If

        kmtWebUtils.SendEmail(sEmailGroup, "K-mobile assistance request", sMsg)
    End Sub


    ''' <summary>
    ''' Handles a help request: logs it with an ALERT prefix, stores the location, and emails the
    ''' company's contacts when any are on record. The reply is OK whether or not an email was sent.
    ''' </summary>
    Function kmobileAlert(ByVal msgId As String, ByVal company As String, ByVal device As String, ByVal user As String, _
                               ByVal lat As Double, ByVal lng As Double, ByVal GPSDateTime As DateTime) As JsonResult
        Dim response As New MessageResponse
        response.msgId = msgId
        response.status = "OK"

        Dim sLine As String
        sLine = "ALERT:" & company & "," & device & "," & user & "," & lat & "," & lng & ",dt=" & GPSDateTime.ToString
        AppendKlog(sLine)

        Dim dtb As New dbAccess(True, company)
        Dim sEmailGroup As String
        ' The contact list is fetched before Disconnect, and the email goes out afterwards; an
        ' empty string means there are no recipients, and the email is skipped.
        sEmailGroup = dtb.GetEmailContacts(company)
        dtb.UpdateLatestLocation(company, device, user, lat, lng, GPSDateTime)
        dtb.Disconnect()

        If sEmailGroup <> "" Then
            SendAlertEmail(sEmailGroup, user, lat, lng, GPSDateTime)
        End If

        Dim jData = Json(response)
        jData.JsonRequestBehavior = JsonRequestBehavior.AllowGet
        Return jData
    End Function

    ''' <summary>
    ''' Health check with no input; replies OK with the fixed msgId 999.
    ''' </summary>
    Function ping() As JsonResult
        Dim response As New MessageResponse
        response.msgId = "999"
        response.status = "OK"

        Dim jData = Json(response)
        jData.JsonRequestBehavior = JsonRequestBehavior.AllowGet
        Return jData
    End Function


#End Region

#Region "Google Stuff"
    ''' <summary>
    ''' Builds one column descriptor; for example, ("User","string") gives
    ''' {"label":"User","type":"string"}.
    ''' </summary>
    Private Function GoogleTableColAsText(ByVal sName As String, ByVal sType As String) As String
        Return "{""label"":""" & sName & """,""type"":""" & sType & """}"
    End Function

    ''' <summary>
    ''' Builds one row as {"c":[{"v":...},...]}. Values that parse as Double stay bare numbers, and
    ''' anything else is JavaScript-escaped and quoted. For example, {"jane.doe","52"} gives
    ''' {"c":[{"v":"jane.doe"},{"v":52}]}, and an empty list gives {"c":[]}.
    ''' </summary>
    Private Function GoogleTableRowAsText(ByVal args As List(Of String)) As String
        Dim sData As String = "{""c"":["
        Dim iNum As Double

        For Each sArg In args
            If Not Double.TryParse(sArg, iNum) Then
                sArg = """" & HttpUtility.JavaScriptStringEncode(sArg) & """"
            End If
            sData &= "{""v"":" & sArg & "},"
        Next

        ' Trim removes the comma after the last cell; the opening brace keeps the front of the
        ' string untouched.
        sData = sData.Trim(",") & "]}"
        Return sData
    End Function

    ''' <summary>
    ''' The company name comes from a text file named after the session ID in the K-sessions temp
    ''' folder. Without that file, the chart queries open dbAccess for "No Company".
    ''' </summary>
    Private Function getcompanycookie() As String
        Dim sSessionid As String = Session.SessionID

        Dim sFile As String = kmtUtils.GetTempFolder & "\K-sessions\" & sSessionid & ".TXT"
        If Not IO.File.Exists(sFile) Then
            Return "No Company"
        End If

        Dim sCompany As String = kmtUtils.ReadCompleteFile(sFile)
        sCompany = kmtWebUtils.CleanCompanyName(sCompany)

        Return sCompany
    End Function

    ''' <summary>
    ''' Pads the totals with three fixed rows, but only for the demo company and only when the
    ''' period is not "today". The rows are appended after the database rows.
    ''' </summary>
    Private Sub AppendDummyDemoData(ByRef rResults As List(Of dbAccess.dbRow), ByVal sCompany As String, ByVal speriod As String)
        If kmtWebUtils.CleanCompanyName(sCompany) <> "Demo Company" Then Return

        If speriod = "today" Then Exit Sub
        rResults.Add(New dbAccess.dbRow({"jane.doe", "52"}))
        rResults.Add(New dbAccess.dbRow({"john.smith", "34"}))
        rResults.Add(New dbAccess.dbRow({"sam.taylor", "4"}))
    End Sub

    ''' <summary>
    ''' Every chart action follows the same path: open dbAccess for the session's company, fetch
    ''' rows, disconnect, then concatenate cols and rows into DataTable JSON. The cells follow the
    ''' order of each row's dbItems.
    ''' </summary>
    Function TotalsByUserInPeriod(ByVal period As String) As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        Dim results = dtb.GetTotals("user", period)
        dtb.Disconnect()

        ' Demo rows are added after Disconnect, so they are only in the reply and never reach the
        ' database.
        AppendDummyDemoData(results, getcompanycookie(), period)

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("User", "string") & ","
        sJSON &= GoogleTableColAsText("NumRecorded", "number")
        sJSON &= "],"

        sJSON &= """rows"": ["
        For Each row In results
            sJSON &= GoogleTableRowAsText(row.dbItems) & ","
        Next
        ' Trim drops the comma after the final row; with no rows, the result ends in "rows": []}.
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function

    ''' <summary>
    ''' Each location row's items fill the Lat, Lon and Name columns by position.
    ''' </summary>
    Function LiveLocations(ByVal maxage As Integer) As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        Dim results = dtb.GetUserLocations()
        dtb.Disconnect()

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("Lat", "number") & ","
        sJSON &= GoogleTableColAsText("Lon", "number") & ","
        sJSON &= GoogleTableColAsText("Name", "string")
        sJSON &= "],"

        sJSON &= """rows"": ["
        For Each row In results
            sJSON &= GoogleTableRowAsText(row.dbItems) & ","
        Next
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function

    Function TotalsByUser() As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        Dim results = dtb.GetTotals("user", "all")
        dtb.Disconnect()

        AppendDummyDemoData(results, getcompanycookie(), "all")

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("UserName", "string") & ","
        sJSON &= GoogleTableColAsText("Total", "number")
        sJSON &= "],"

        sJSON &= """rows"": ["
        For Each row In results
            sJSON &= GoogleTableRowAsText(row.dbItems) & ","
        Next
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function


    ''' <summary>
    ''' Only the first nine rows are shown individually; the second item of every later row is
    ''' summed into one Other row. For example, twelve features whose last three totals are 5, 3 and
    ''' 2 give nine rows plus Other=10.
    ''' </summary>
    Function TotalsByFeature() As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        Dim results = dtb.GetTotals("feature", "all")
        dtb.Disconnect()

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("Feature", "string") & ","
        sJSON &= GoogleTableColAsText("Total", "number")
        sJSON &= "],"

        Dim iOther As Integer = 0
        Dim iPos As Integer
        sJSON &= """rows"": ["
        For Each row In results
            ' iPos starts at zero by default, so positions 0 to 8 are emitted as their own rows.
            If iPos < 9 Then
                sJSON &= GoogleTableRowAsText(row.dbItems) & ","
            Else
                iOther += kmtUtils.ToInt(row.dbItems(1))
            End If
            iPos += 1
        Next
        If iOther > 0 Then
            ' iOther is converted to a string, which parses back as a number, so Other is emitted
            ' unquoted; no trailing comma is added here.
            sJSON &= GoogleTableRowAsText(New List(Of String)({"Other", iOther}))
        End If
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function

    Function DeviceUtilisation() As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        ' Cells fill the five columns below by their position in dbItems.
        Dim results = dtb.GetUtilisations()
        dtb.Disconnect()

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("Device", "string") & ","
        sJSON &= GoogleTableColAsText("Current User", "string") & ","
        sJSON &= GoogleTableColAsText("Last Seen", "string") & ","
        sJSON &= GoogleTableColAsText("Utilisaton", "string") & ","
        sJSON &= GoogleTableColAsText("Version", "string")
        sJSON &= "],"

        sJSON &= """rows"": ["
        For Each row In results
            sJSON &= GoogleTableRowAsText(row.dbItems) & ","
        Next
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function


    Function OverallProgress() As String
        Dim dtb As New dbAccess(True, getcompanycookie())
        ' Rows come from GetTotalProgress called with "week" and fill the two columns by position.
        Dim results = dtb.GetTotalProgress("week")
        dtb.Disconnect()

        Dim sJSON As String
        sJSON = "{"
        sJSON &= """cols"": ["
        sJSON &= GoogleTableColAsText("Month", "string") & ","
        sJSON &= GoogleTableColAsText("RunningTotal", "number")
        sJSON &= "],"

        sJSON &= """rows"": ["
        For Each row In results
            sJSON &= GoogleTableRowAsText(row.dbItems) & ","
        Next
        sJSON = sJSON.Trim(",") & "]}"
        Return sJSON
    End Function


#End Region

End Class
