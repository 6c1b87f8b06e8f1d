Imports System.Globalization
Imports Cw6HttpClient
Imports Microsoft.VisualBasic.FileIO

Namespace Global.CWReportFetcher
    ''' <summary>
    ''' Reads the service's reports and client data from the records server through 003's CwApi,
    ''' logged in with the settings httpProtocol, serverOrIP, CWPort, prefix, CWUser, CWPW and
    ''' CWEligADAPDomainPK.
    ''' </summary>
    Public Class ReportFetcher
        ''' <summary>
        ''' One shared fetcher that keeps no state between calls, since each call reads the settings
        ''' and opens its own session.
        ''' </summary>
        Public Shared ReadOnly Instance As New ReportFetcher

        ''' <summary>
        ''' Looked up at each use, so a changed setting applies to the next connection.
        ''' </summary>
        Private Shared Function Settings() As SimpleSettings.SimpleSettings
            Return CWADAPCore.CWADAPCore.Instance.Settings()
        End Function

        Private Function Connect() As CwApiSession
            ' The first argument is True only when httpProtocol is "https"; any other value passes
            ' False.
            Dim sess As New CwApiSession(Settings.GetValue("httpProtocol") = "https", Settings.GetValue("serverOrIP"), Settings.GetValue("CWPort"), Settings.GetValue("prefix"))
            CwApi.Session.Login(sess, Settings.GetValue("CWUser"), Settings.GetValue("CWPW"), Settings.GetValue("CWEligADAPDomainPK"))
            Return sess
        End Function

        ''' <summary>The report as table 0, one text column per report column.</summary>
        Private Function FetchReport(reportPK As String, fromDate As Object, toDate As Object, dumpSetting As String, dumpName As String) As DataSet
            ' Each report gets its own session, which the Finally logs out even when reading
            ' fails.
            Dim sess As CwApiSession = Connect()
            Dim table As New DataTable(dumpName)
            Try
                Using parser As New TextFieldParser(CwApi.CustReport.GetReportCsvStream(sess, reportPK, fromDate, toDate, "", False, False))
                    parser.Delimiters = {","}
                    ' The first CSV record names the columns; a name that appears twice makes
                    ' Columns.Add throw DuplicateNameException.
                    For Each name As String In parser.ReadFields()
                        table.Columns.Add(name, GetType(String))
                    Next
                    While Not parser.EndOfData
                        ' A record with more fields than the header throws ArgumentException,
                        ' while one with fewer leaves the remaining columns DBNull.
                        table.Rows.Add(parser.ReadFields())
                    End While
                End Using
            Finally
                CwApi.Session.Logout(sess)
            End Try
            Dim ds As New DataSet
            ds.Tables.Add(table)
            ' The dump is written after logout and only when the setting's text is exactly "True";
            ' the file name is dumpName, an underscore and the local time as yyyyMMddHHmmss, and
            ' the schema is included so the table reads back as written.
            If Settings.GetValue(dumpSetting) = "True" Then
                Dim dir As String = Settings.GetValue("DecryptedFilesDirectory")
                Directory.CreateDirectory(dir)
                ds.WriteXml(Path.Combine(dir, dumpName & "_" & Now.ToString("yyyyMMddHHmmss") & ".xml"), XmlWriteMode.WriteSchema)
            End If
            Return ds
        End Function

        Public Function FetchEligibilityReport() As DataSet
            ' Passes Nothing for both dates, unlike the update report, which passes a from and to
            ' date.
            Return FetchReport(Settings.GetValue("EligFileReportPK"), Nothing, Nothing, "EligFileDumpSourceXML", "EligibilityReport")
        End Function

        ''' <summary>
        ''' Logs each client of the update report for the period since LastEligibilityExport, then
        ''' moves LastEligibilityExport to this run's time.
        ''' </summary>
        Public Sub FetchAndProcessCWEligibilityUpdateReport()
            Dim data As SimpleSettings.SimpleSettings = SimpleSettings.SettingsManager.Instance.GetSettings("Data")
            ' The same runTime closes this window and, once saved, opens the next, so consecutive
            ' runs cover adjoining periods.
            Dim runTime As Date = Now
            ' Parsed with invariant rules matching the format written below; a missing value gives
            ' "" and Date.Parse throws, so nothing is fetched or moved.
            Dim since As Date = Date.Parse(data.GetValue("LastEligibilityExport"), CultureInfo.InvariantCulture)
            Dim ds As DataSet = FetchReport(Settings.GetValue("EligUpdateReportPK"), since, runTime, "EligUpdateDumpSourceXML", "EligibilityUpdateReport")
            For Each dr As DataRow In ds.Tables(0).Rows
                ' Column names come from settings, and a name the report lacks makes dr(...) throw
                ' ArgumentException, which leaves LastEligibilityExport unchanged so the next run
                ' covers the same period again.
                SimpleSettings.SimpleLog.Instance.LogEvent("Eligibility update for client " & dr(Settings.GetValue("EligFileCol01")).ToString,
                    "approved: " & dr(Settings.GetValue("EligUpdateApprovedFieldName")).ToString &
                    "; status: " & dr(Settings.GetValue("EligUpdateStatusFieldName")).ToString &
                    "; begin: " & dr(Settings.GetValue("EligUpdateBeginDateFieldName")).ToString &
                    "; end: " & dr(Settings.GetValue("EligUpdateEndDateFieldName")).ToString)
            Next
            ' Written only after every row is logged, with seconds kept so the next window starts
            ' at this run's moment.
            data.SetValue("LastEligibilityExport", runTime.ToString("M/d/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>For each client ID its personal-info document, or Nothing where the server has no such client.</summary>
        Public Function GetClientData(clientIds As List(Of String)) As Dictionary(Of String, Dictionary(Of String, ezjson.JSONValue))
            ' One session serves every lookup and is logged out once in the Finally.
            Dim sess As CwApiSession = Connect()
            Dim result As New Dictionary(Of String, Dictionary(Of String, ezjson.JSONValue))
            Try
                For Each id As String In clientIds
                    Dim found As Dictionary(Of String, ezjson.JSONValue) = CwApi.Client.clientSearch(sess, "", "", "", "", id, "", False)
                    If CwApi.Doc.NumDocRows(found) = 0 Then
                        ' A client the search doesn't find maps to Nothing; an ID listed twice is
                        ' looked up twice and the later answer stays.
                        result(id) = Nothing
                    Else
                        result(id) = CwApi.Client.clientPersonalInfo(sess, CwApi.Doc.RowValFromColName(found, "ClientPK").Rval.GetKnownString(),
                                                                     CwApi.Doc.RowValFromColName(found, "MapClientPK").Rval.GetKnownString(), False)
                    End If
                Next
            Finally
                CwApi.Session.Logout(sess)
            End Try
            Return result
        End Function
    End Class
End Namespace
