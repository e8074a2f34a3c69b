''' <summary>
''' Builds a single shared settings object that reads "key=value" lines from Config.ini beside the
''' executable, once, when first requested. GetInstance creates it on first use; the constructor
''' fixes the application path with a trailing separator and then calls LoadProperties, which fills
''' a sorted list keyed by upper-cased names. The typed getters look up those upper-case keys and
''' return a default when a key is absent or its text cannot be converted. The class calls
''' LoadProperties only from its constructor, so edits to the file are not picked up by an instance
''' that already exists.
''' </summary>
Public Class ConfigFactory
    Private prvConfigFile As String
    Private prvLogsFile As String
    Private prvAppPath As String
    Private Shared prvInstance As ConfigFactory
    Private prvProperties As SortedList(Of String, String)

    Public ReadOnly Property GetLogsFileFullPath() As String
        Get
            ' The full path is plain concatenation, so it depends on the constructor having
            ' already added the trailing separator.
            Return prvAppPath & prvLogsFile
        End Get
    End Property
    Public ReadOnly Property GetLogsFile() As String
        Get
            Return prvLogsFile
        End Get
    End Property
    Public ReadOnly Property GetServiceQueryInterval() As Double
        Get
            If prvProperties.ContainsKey("SERVICE QUERY INTERVAL") Then
                ' Text that IsNumeric rejects, such as "fast", falls back to the same 1000 as a
                ' missing key.
                If IsNumeric(prvProperties("SERVICE QUERY INTERVAL")) Then
                    Return CDbl(prvProperties("SERVICE QUERY INTERVAL"))
                Else
                    Return 1000
                End If
            Else
                Return 1000
            End If
        End Get
    End Property
    Public ReadOnly Property MultiClub() As String
        Get
            If prvProperties.ContainsKey("MULTI CLUB") Then
                Return prvProperties("MULTI CLUB")
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property NetDomain() As String
        Get
            If prvProperties.ContainsKey("NET DOMAIN") Then
                Return prvProperties("NET DOMAIN")
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property GetListenerAddress() As String
        Get
            If prvProperties.ContainsKey("LISTENER ADDRESS") Then
                Return prvProperties("LISTENER ADDRESS")
            Else
                Return "0.0.0.0"
            End If
        End Get
    End Property
    Public ReadOnly Property GetListenerPort() As Integer
        Get
            If prvProperties.ContainsKey("LISTENER PORT") Then
                Dim p As String = prvProperties("LISTENER PORT")
                If IsNumeric(p) Then
                    ' CInt rounds a fraction, so "3000.6" gives 3001; a numeric value beyond the
                    ' Integer range passes IsNumeric and makes CInt throw OverflowException.
                    Return CInt(p)
                Else
                    Return 3000
                End If
            Else
                Return 3000
            End If
        End Get
    End Property
    Public ReadOnly Property SaveLogsToFile() As Boolean
        Get
            If prvProperties.ContainsKey("SAVE LOGS TO FILE") Then
                Dim p As String = prvProperties("SAVE LOGS TO FILE").Trim.ToUpper
                ' Only "YES" or "TRUE" in any letter case count as true; other text such as "1" or
                ' "on" reads as false.
                If p.CompareTo("YES") = 0 Or p.CompareTo("TRUE") = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property StartListenerAtStartUp() As Boolean
        Get
            If prvProperties.ContainsKey("START LISTENER AT STARTUP") Then
                Dim p As String = prvProperties("START LISTENER AT STARTUP").Trim.ToUpper
                If p.CompareTo("YES") = 0 Or p.CompareTo("TRUE") = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the live list itself, so any change a caller makes is seen by every getter.
    ''' </summary>
    Public ReadOnly Property GetAllProperties() As SortedList(Of String, String)
        Get
            Return prvProperties
        End Get
    End Property
    Public Function GetConfigFileFullPath() As String
        Return prvAppPath & prvConfigFile
    End Function
    Public ReadOnly Property GetConfigFileName() As String
        Get
            Return prvConfigFile
        End Get
    End Property
    Public ReadOnly Property GetApplicationPath() As String
        Get
            Return prvAppPath
        End Get
    End Property
    Public Shared Function GetInstance() As ConfigFactory
        ' The first call builds the object and loads the file; later calls return that same
        ' object.
        If prvInstance Is Nothing Then
            prvInstance = New ConfigFactory
        End If
        Return prvInstance
    End Function
    Private Sub New()
        prvAppPath = Application.StartupPath
        ' Adds the separator so that a path like "C:\App" becomes "C:\App\Config.ini" when joined.
        If Not prvAppPath.EndsWith(IO.Path.DirectorySeparatorChar) Then prvAppPath &= IO.Path.DirectorySeparatorChar
        prvConfigFile = "Config.ini"
        prvLogsFile = "Logs.ini"
        prvProperties = New SortedList(Of String, String)
        LoadProperties()
    End Sub
    Private Sub LoadProperties()
        Dim sep As String = "="
        ' With no file, the list stays empty and every getter returns its default.
        If IO.File.Exists(GetConfigFileFullPath) Then
            Dim ex As System.Exception = Nothing
            Dim ln() As String = Nothing
            Try
                ln = IO.File.ReadAllLines(GetConfigFileFullPath)
            Catch exx As System.Exception
                ex = exx
            End Try
            ' A read failure is swallowed and leaves the list empty, just as a missing file does.
            If ex IsNot Nothing Then Exit Sub
            For Each l As String In ln
                If l Is Nothing Then l = ""
                l = l.Trim

                ' Lines starting with ";" are comments; blank lines and lines without "=" give an
                ' index of -1 and are skipped below.
                If Not l.StartsWith(";") Then
                    Dim i As Integer = l.IndexOf(sep)
                    ' Requiring i > 0 drops lines with an empty key such as "=x"; the split is at
                    ' the first "=", so "A=b=c" gives key A and value "b=c".
                    If i > 0 Then
                        Dim strKey As String = l.Substring(0, i).Trim
                        Dim strVal As String = l.Substring(i + sep.Length).Trim
                        ' Keys are upper-cased, so "Listener Port" and "LISTENER PORT" in the file
                        ' name the same setting, and when a key repeats, the first value read is
                        ' kept.
                        If Not prvProperties.ContainsKey(strKey.ToUpper) Then prvProperties.Add(strKey.ToUpper, strVal)
                    End If
                End If
            Next
        Else
            Exit Sub
        End If
    End Sub
End Class
