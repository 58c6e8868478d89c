' Supplies connection strings and other settings read from the application's appSettings, and
' writes log lines for the web application. Most getters read a single key. The main connection
' string is chosen per request: a hospital code stored in the session selects a key of the form
' "ConnString-<code>", and when that key is missing the method falls back to the shared
' "ConnString". The "ForFunc" variants then strip provider segments from that string.
' SaveTextToFile and LogQuery append to text files under the site's ErrorLog folder and share a
' lock. GetClientIPAddress, IsPublicNetwork and IsInternalAddress classify the caller from request
' server variables.
Imports System.Globalization
Imports System.Configuration
Imports System.Web

Public Class AppSettings


    Private _HoCode As String

    ''' <summary>
    ''' Shared, so file appends are serialized across all instances of this class in the process,
    ''' not just within one object.
    ''' </summary>
    Private Shared ReadOnly _LogLock As New Object

    Public Function GetConnectionString() As String

        Try

            Dim Connection As String = ""
            ' Any failure reading the session, such as no current HttpContext or no session, is
            ' swallowed so the code falls through to the default key instead of throwing.
            Try
                ' Len of a missing session value is 0, so an absent hospital code skips the
                ' per-hospital lookup.
                If Len(HttpContext.Current.Session("HoCode")) > 0 Then
                    Connection = GetHospitalConnection(HttpContext.Current.Session("HoCode"))
                End If
            Catch ex As Exception

            End Try


            If Connection.Length = 0 Then
                ' ToString on a missing key throws a NullReferenceException, which the outer
                ' handler wraps with the "Not Found" message.
                Connection = ConfigurationManager.AppSettings("ConnString").ToString()
            End If

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetConnectionStringPayroll() As String

        Try

            Dim Connection As String = ""

            Connection = ConfigurationManager.AppSettings("PayrollConnString").ToString()


            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetConnectionStringFinance() As String

        Try



            Dim Connection As String = ""

            Connection = ConfigurationManager.AppSettings("cAccounts").ToString()

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetConnectionStringClinic() As String

        Try
            Dim Connection As String = ""

            Connection = ConfigurationManager.AppSettings("cClinic").ToString()

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function


    Public Function GetClinicalUser() As String

        Try
            ' The trailing dot lets callers place the result directly before a name; a missing key
            ' returns "" so nothing is prefixed.
            Return ConfigurationManager.AppSettings("ClinicalUser").ToString() + "."
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetPastryUser() As String

        Try
            Return ConfigurationManager.AppSettings("PastryUser").ToString() + "."
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetPayrollUser() As String

        Try
            Return ConfigurationManager.AppSettings("PayrollUser").ToString() + "."
        Catch ex As Exception
            Return ""
        End Try

    End Function


    Public Function GetOracleVersion() As String

        Try
            Return ConfigurationManager.AppSettings("OracleVersion").ToString()
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetVitalsOldMethod() As String

        Try
            ' Only a value that Val reads as exactly 1 gives True; missing or non-numeric text
            ' gives False.
            Return IIf(Val(ConfigurationManager.AppSettings("VitalsOldMethod").ToString()) = 1, True, False)

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetHospitalShortName() As String

        Try
            Return ConfigurationManager.AppSettings("HospitalShortName").ToString()
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function GetHouseKeepingOutletCode() As String

        Try


            Return ConfigurationManager.AppSettings("HouseKeepingOutletCode").ToString()

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function GetHospitalConnection(ByVal sHospitalId As String) As String

        Try
            ' A missing per-hospital key makes ToString throw, and the handler then uses the
            ' shared "ConnString" instead, so an unknown code still gets a connection.
            Return ConfigurationManager.AppSettings("ConnString-" + sHospitalId).ToString()
        Catch ex As Exception
            Return ConfigurationManager.AppSettings("ConnString").ToString()
        End Try

    End Function

    Public Function GetDocumentFileTypes() As String

        Try

            ' A missing key throws inside ToString and lands in the handler, so both a missing and
            ' an empty setting yield the same default list.
            If ConfigurationManager.AppSettings("DocumentFileTypes").ToString() = "" Then
                Return "gif, jpg, jpeg, png, doc, docx, xls, xlsx, pdf"
            Else
                Return ConfigurationManager.AppSettings("DocumentFileTypes").ToString()
            End If

        Catch ex As Exception
            Return "gif, jpg, jpeg, png, doc, docx, xls, xlsx, pdf"
        End Try

    End Function

    Public Function GetVideoFileTypes() As String

        Try

            If ConfigurationManager.AppSettings("DocumentVideoFileTypes").ToString() = "" Then
                Return "mp4,mp3,mov,avi"
            Else
                Return ConfigurationManager.AppSettings("DocumentVideoFileTypes").ToString()
            End If

        Catch ex As Exception
            Return "mp4,mp3,mov,avi"
        End Try

    End Function

    Public Function GetImageFileTypes() As String

        Try

            If ConfigurationManager.AppSettings("ImageFileTypes").ToString() = "" Then
                Return "gif, jpg, jpeg, png"
            Else
                Return ConfigurationManager.AppSettings("ImageFileTypes").ToString()
            End If

        Catch ex As Exception
            Return "gif, jpg, jpeg, png"
        End Try

    End Function

    Public Function GetMaxRequestLength() As Integer

        Try
            ' Reads the httpRuntime section of the site's root web.config; MaxRequestLength is in
            ' kilobytes.
            Dim rootWebConfig = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~")
            Dim section = TryCast(rootWebConfig.GetSection("system.web/httpRuntime"), System.Web.Configuration.HttpRuntimeSection)

            ' If the section is absent, the TryCast yields Nothing and this line throws, which
            ' returns the 4096 fallback.
            Return section.MaxRequestLength

        Catch ex As Exception
            Return 4096
        End Try

    End Function

    ''' <summary>
    ''' Appends one timestamped line, including the client IP, to a log file, defaulting to
    ''' ErrorLog/Errorlog.txt under the site root, then mirrors the text to the Windows event log.
    ''' The result is True only when the file write succeeded; event log failures never affect it.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String, _
    Optional ByVal ex As System.Exception = Nothing, _
    Optional ByVal FullPath As String = "", _
    Optional ByVal ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objReader As System.IO.StreamWriter
        Dim _FormattedString As String = ""

        Dim _StackTrace As System.Diagnostics.StackTrace
        Dim _LineNumber As Integer

        Try

            If Not IsNothing(ex) Then
                _StackTrace = New System.Diagnostics.StackTrace(ex, True)
                _FormattedString = " - Line : "
                ' Takes the outermost frame of the exception's trace, which is the method where it
                ' was caught; the number is 0 when no file and line information is available.
                _LineNumber = _StackTrace.GetFrame(_StackTrace.FrameCount - 1).GetFileLineNumber()
                _FormattedString &= _LineNumber.ToString()
            End If
            If FullPath.Length = 0 Then
                FullPath = HttpContext.Current.Server.MapPath("~") + "/ErrorLog/Errorlog.txt"

            End If
            SyncLock _LogLock
                objReader = New System.IO.StreamWriter(FullPath, True)

                ' The timestamp puts the day first and uses a 12-hour clock with AM/PM, formatted
                ' with the invariant culture so it looks the same on any server locale.
                objReader.WriteLine(DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " : " & GetClientIPAddress() & " :" & strData & _FormattedString)
                objReader.Close()
            End SyncLock
            bAns = True
        Catch e1 As Exception
            ErrInfo = e1.Message
        End Try

        Try
            ' Creating an event source normally needs administrative rights; any failure here is
            ' ignored so logging never throws.
            If Not EventLog.SourceExists("EMR") Then
                EventLog.CreateEventSource("EMR", "Ellíder")
                EventLog.WriteEntry("EMR", strData)
            Else
                EventLog.WriteEntry("EMR", strData)
            End If
        Catch ex2 As Exception
        End Try
        Return bAns

    End Function

    Public Function GetPayrollConnectionString() As String
        Try
            Dim Connection As String = ""
            Connection = ConfigurationManager.AppSettings("PayrollConnString").ToString()
            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try
    End Function

    Public Function IsSysatroPACSEnabled() As Boolean
        Try
            ' The setting's text is converted to Boolean implicitly, so text that cannot be
            ' converted raises an exception and the handler returns False.
            Return ConfigurationManager.AppSettings("EnableSysatroPACS")
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetConnectionStringForFunc() As String

        Try

            Dim Connection As String = ""

            Dim Cons As New ArrayList
            ' Unlike GetConnectionString, there is no inner handler here, so a missing HttpContext
            ' or session becomes the wrapped "Not Found" exception.
            If Len(HttpContext.Current.Session("HoCode")) > 0 Then
                Connection = GetHospitalConnection(HttpContext.Current.Session("HoCode"))
            End If

            If Connection.Length = 0 Then
                Connection = ConfigurationManager.AppSettings("ConnString").ToString()
            End If

            Dim cnsArray() As String
            cnsArray = Connection.Split(";")
            Dim icnt As Integer

            ' Blanks every segment whose lowercase text contains "provider". For example,
            ' "Provider=P;Data Source=D;User Id=U;" splits into four parts, including a trailing
            ' empty one, and its first part is cleared.
            For icnt = 0 To cnsArray.Length - 1

                If cnsArray(icnt).ToLower().Contains("provider") Then
                    cnsArray(icnt) = ""
                End If

            Next

            Connection = ""
            ' Rejoins the non-empty segments with ";", dropping the blanked ones and any trailing
            ' empty part, so the example becomes "Data Source=D;User Id=U".
            For icnt = 0 To cnsArray.Length - 1
                If cnsArray(icnt) <> "" Then
                    Connection = IIf(Connection = "", cnsArray(icnt), Connection & ";" & cnsArray(icnt))
                End If
            Next

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetClientIPAddress() As String

        Try

            Dim context As HttpContext = HttpContext.Current

            ' With a forwarding header, the leftmost entry is used untrimmed, so a header of "A,
            ' B" gives "A"; otherwise the direct peer address is used.
            Dim ip As String = context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If String.IsNullOrEmpty(ip) Then
                ip = context.Request.ServerVariables("REMOTE_ADDR")
            Else
                Dim addresses() As String = ip.Split(",")
                ip = addresses(0)
            End If

            ' The IPv6 loopback is reported as the server's machine name so local requests show a
            ' readable host.
            If ip = "::1" Then ip = context.Server.MachineName
            Return ip
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the caller appears to come from outside the internal network, and False on
    ''' any error, so failures count as internal.
    ''' </summary>
    Public Function IsPublicNetwork() As Boolean
        Try
            Dim publicIP = ConfigurationManager.AppSettings("InternetGatewayIPs")
            If IsNothing(publicIP) Then publicIP = ""

            Dim context As HttpContext = HttpContext.Current

            Dim ip As String = context.Request.ServerVariables("REMOTE_ADDR")
            Dim forwarded As String = context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            ' The forwarding header is considered only when the direct peer is itself internal,
            ' that is, a local proxy.
            If Not String.IsNullOrEmpty(forwarded) AndAlso IsInternalAddress(ip, publicIP) Then
                ' The request came through internal proxies: walk the chain from the
                ' nearest hop outwards and stop at the first address outside the network.
                Dim addresses() As String = forwarded.Split(",")
                For i As Integer = addresses.Length - 1 To 0 Step -1
                    Dim hop As String = addresses(i).Trim()
                    If hop.Length = 0 Then Continue For
                    ip = hop
                    ' If every hop is internal, the loop ends with ip holding the leftmost
                    ' non-empty entry.
                    If Not IsInternalAddress(hop, publicIP) Then Exit For
                Next
            End If

            Return Not IsInternalAddress(ip, publicIP)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An address found inside the configured gateway list counts as external even if it lies in a
    ''' private range; otherwise the pattern decides.
    ''' </summary>
    Private Function IsInternalAddress(ByVal ip As String, ByVal gatewayIPs As String) As Boolean
        If Not String.IsNullOrEmpty(gatewayIPs) AndAlso gatewayIPs.IndexOf(ip) >= 0 Then
            Return False
        End If
        Return System.Text.RegularExpressions.Regex.IsMatch(ip, "(^127\.)|(^10\.)|(^172\.1[6-9]\.)|(^172\.2[0-9]\.)|(^172\.3[0-1]\.)|(^192\.168\.)|(^::1$)")
    End Function

    ''' <summary>
    ''' Appends the method name and query to ErrorLog/DebugLog.txt only while the session holds a
    ''' non-empty "Debug" value. The session check runs outside the handler, so a missing
    ''' HttpContext throws to the caller.
    ''' </summary>
    Sub LogQuery(ByVal MethodName As String, ByVal sQuery As String)

        If Len(HttpContext.Current.Session("Debug")) > 0 Then

            Dim bAns As Boolean = False
            Dim objReader As System.IO.StreamWriter
            Dim FullPath As String

            Try

                FullPath = HttpContext.Current.Server.MapPath("~") + "/ErrorLog/DebugLog.txt"

                ' Uses the same lock as SaveTextToFile, so debug and error lines never interleave
                ' within a write.
                SyncLock _LogLock
                    objReader = New System.IO.StreamWriter(FullPath, True)

                    objReader.WriteLine("--" + DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "  " + MethodName + "  :   " + vbCrLf + sQuery)
                    objReader.Close()
                End SyncLock
            Catch ex As Exception
                ' Write failures are routed to the error log rather than rethrown, so debug
                ' logging never breaks the query path.
                Me.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            End Try

        End If

    End Sub

    Function GetVersionNumber() As String

        ' Returns all four parts of the executing assembly's version.
        Return Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4)

    End Function

    Public Function GetDefaultConnectionString(Optional ByVal mhcode As String = "") As String

        Try

            Dim Connection As String = ""

            ' An explicit hospital code bypasses the session; an unknown code still falls back to
            ' "ConnString" inside GetHospitalConnection.
            If mhcode <> "" Then
                Connection = GetHospitalConnection(mhcode)
            Else
                Connection = ConfigurationManager.AppSettings("ConnString").ToString()
            End If

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function


    Public Function GetDefaultConnectionStringForFunc(Optional ByVal mhcode As String = "") As String

        Try

            Dim Connection As String = ""

            Dim Cons As New ArrayList
            ' Same provider-stripping as GetConnectionStringForFunc, but the hospital code comes
            ' from the parameter instead of the session.
            If mhcode <> "" Then
                Connection = GetHospitalConnection(mhcode)
            End If

            If Connection.Length = 0 Then
                Connection = ConfigurationManager.AppSettings("ConnString").ToString()
            End If

            Dim cnsArray() As String
            cnsArray = Connection.Split(";")
            Dim icnt As Integer

            For icnt = 0 To cnsArray.Length - 1

                If cnsArray(icnt).ToLower().Contains("provider") Then
                    cnsArray(icnt) = ""
                End If

            Next

            Connection = ""
            For icnt = 0 To cnsArray.Length - 1
                If cnsArray(icnt) <> "" Then
                    Connection = IIf(Connection = "", cnsArray(icnt), Connection & ";" & cnsArray(icnt))
                End If
            Next

            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetConnectionStringExcel(Type As String) As String

        Try

            Dim Connection As String = ""

            If Connection.Length = 0 Then
                ' The comparison is exact and case-sensitive; any other extension, including
                ' ".XLSX", uses the xls key.
                If Type = ".xlsx" Then
                    Connection = ConfigurationManager.AppSettings("ConnStringExcel(xlsx)").ToString()
                Else
                    Connection = ConfigurationManager.AppSettings("ConnStringExcel(xls)").ToString()
                End If
            End If


            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try

    End Function

    Public Function GetConnectionStringPastry() As String


        Try

            Dim Connection As String = ""

            Connection = ConfigurationManager.AppSettings("cPastry").ToString()


            Return Connection
        Catch ex As Exception
            Throw New Exception("Not Found cPastry Configuration Settings", ex)
        End Try

    End Function
End Class
