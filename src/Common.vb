''' <summary>
''' Holds add-in-wide state: user, language and SysDep values read from the add-in object, a
''' formatter that centres trace titles in an 80-character line, and a database handle built on
''' first use. ConnectionString parses the shared avo.ini file with ConfigParser and tests the
''' configured server. Only if that test succeeds does it take the string from the Helper class. Db
''' wraps that string in a SqlDatabase, so both stay empty or Nothing while the server cannot be
''' reached.
''' </summary>
Module Common

    Private _ConnectionString As String

    Public ReadOnly Property User() As String
        Get
            Return Globals.ThisAddIn.User
        End Get
    End Property

    Public ReadOnly Property Lg() As String
        Get
            Return Globals.ThisAddIn.Lg
        End Get
    End Property

    Public ReadOnly Property SysDep() As String
        Get
            Return Globals.ThisAddIn.SysDep
        End Get
    End Property

    ''' <summary>
    ''' Resize the Title of the Trace to be Large of 80 Characters
    ''' </summary>
    ''' <param name="value">Title of the Trace</param>
    ''' <param name="c">Character to be display (- / ...)</param>
    Public Function TraceTitle(ByVal value As String, ByVal c As Char) As String
        'Si vide alors c'est du vide
        If Not String.IsNullOrEmpty(value) Then
            'On rajoute au moins 1 espace au debut et a la fin
            If Not value.StartsWith(" ") Then value = " " & value
            If Not value.EndsWith(" ") Then value &= " "
        End If
        'Prepare
        Dim startChar As String = String.Empty
        ' A space fill gets a '-' at each end, which is why lenRight subtracts twice the length of
        ' startChar.
        If c = " "c Then
            startChar = "-"
        End If
        Dim sizeTitle As Integer = value.Length
        ' Example: " Hello " with c = '-' gives sizeTitle 7 and lenLeft CInt(36.5) = 36 by
        ' banker's rounding. lenRight is then 80 - 0 - 36 - 7 = 37, so the line is 80 characters;
        ' with c = ' ' the two dashes take lenRight down to 35.
        Dim lenLeft As Integer = CInt(Math.Abs((80 - sizeTitle) / 2))
        Dim lenRight As Integer = 80 - (2 * startChar.Length) - lenLeft - sizeTitle
        'Return
        Return String.Format("{0}{1}{2}{3}{0}", startChar, StrDup(lenLeft, c), value, StrDup(lenRight, c))
    End Function

    Public Property ConnectionString As String
        Get
            ' An empty value is never cached as a result, so while the server is unreachable every
            ' read re-parses the file and retries the connection. A missing file throws
            ' FileNotFoundException out of this getter.
            If String.IsNullOrEmpty(_ConnectionString) Then
                Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                Dim avoIniFile = String.Format("{0}\Top System\Miridor\avo.ini", folder)
                Dim parser As New ConfigParser(avoIniFile)
                If parser.IsServerAvailable(30000) Then
                    Dim commonHelper As New Global.Miridor.Common.Helper()
                    _ConnectionString = commonHelper.ConnectionString
                Else
                    _ConnectionString = String.Empty
                End If
            End If
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property

    Private _db As Microsoft.Practices.EnterpriseLibrary.Data.Database
    Public ReadOnly Property Db() As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Get
            ' The handle is created only once; assigning ConnectionString afterwards does not
            ' rebuild it.
            If IsNothing(_db) And Not String.IsNullOrEmpty(ConnectionString) Then
                _db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(ConnectionString)
            End If
            Return _db
        End Get
    End Property

End Module
