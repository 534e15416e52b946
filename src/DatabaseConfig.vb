''' <summary>
''' Holds one database section's settings as parsed by ConfigParser, identified by its bracketed
''' section name.
''' </summary>
Public Class DatabaseConfig
    Public Property SectionName As String
    Public Property ServerName As String
    Public Property Database As String
    Public Property IntegratedLogin As Boolean
    Public Property LogId As String
    Public Property LogPass As String
End Class
