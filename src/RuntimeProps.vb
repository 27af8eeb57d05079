' Shared state holding the Db that scripts run against and the script root folder.
Imports AplikaceSkriptu.MSSQL

Public Class RuntimeProps
    Public Shared db As Db
    Public Shared dbName As String
    Public Shared folder As String
End Class
