Imports System.Data.SqlClient

''' <summary>
''' SQL Server connection settings. Value is the SqlClient connection string built from them.
''' </summary>
Public Class ConnectionString
    Implements IServerDbConfig

    ''' <summary>
    ''' All six settings are fixed by the constructor and nothing changes them afterwards, so Value
    ''' gives the same string on every read.
    ''' </summary>
    Private _server As String
    Private _instance As String
    Private _database As String
    Private _winAuth As Boolean
    Private _user As String
    Private _pwd As String

    ' An empty instance name is the default instance.
    Public Sub New(server As String, instance As String, database As String, winAuth As Boolean, user As String, pwd As String)
        _server = server
        _instance = instance
        _database = database
        _winAuth = winAuth
        _user = user
        _pwd = pwd
    End Sub

    Public ReadOnly Property DbServer As String Implements IServerDbConfig.DbServer
        Get
            Return _server
        End Get
    End Property

    Public ReadOnly Property DbWinAuth As Boolean Implements IServerDbConfig.DbWinAuth
        Get
            Return _winAuth
        End Get
    End Property

    Public ReadOnly Property DbUser As String Implements IServerDbConfig.DbUser
        Get
            Return _user
        End Get
    End Property

    Public ReadOnly Property DbPwd As String Implements IServerDbConfig.DbPwd
        Get
            Return _pwd
        End Get
    End Property

    Public ReadOnly Property DbDatabase As String Implements IServerDbConfig.DbDatabase
        Get
            Return _database
        End Get
    End Property

    ''' <summary>
    ''' Value is rebuilt on every read through SqlConnectionStringBuilder, which quotes any setting
    ''' containing characters such as ';' or '=', so a password with them still yields a valid
    ''' string.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Dim csb As New SqlConnectionStringBuilder()
            ' A null or empty instance gives the bare server: server db1 with instance SQLEXPRESS
            ' gives Data Source db1\SQLEXPRESS, and with no instance just db1.
            If String.IsNullOrEmpty(_instance) Then
                csb.DataSource = _server
            Else
                csb.DataSource = _server & "\" & _instance
            End If
            csb.InitialCatalog = _database
            ' With Windows authentication the user and password are left out of the string, though
            ' DbUser and DbPwd still return them.
            If _winAuth Then
                csb.IntegratedSecurity = True
            Else
                csb.UserID = _user
                csb.Password = _pwd
            End If
            Return csb.ConnectionString
        End Get
    End Property
End Class
