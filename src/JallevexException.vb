' Exception whose message is a resource key that it resolves to display text, and whose severity,
' event id and system flag it reads from that key. Each constructor sets the type to Critical and
' then calls TranslateMessage, which may override it. GetAllMessages joins this text with the text
' of every inner exception. ShowMessageBox shows that joined text with an icon chosen by severity.
Imports System.Resources

Public NotInheritable Class JallevexException
    Inherits Exception

    Private _eventId As Short
    Private _msgInfo As String
    Private _type As ExceptionTypeEnum
    Private _isSystemException As Boolean
    Private _isKnown As Boolean

    Public Sub New(errMsg As String)
        MyBase.New(errMsg)
        ' Critical is set before translation, so a key that is not found or has an unlisted
        ' severity letter stays Critical.
        _type = ExceptionTypeEnum.Critical
        TranslateMessage(Me, Nothing)
    End Sub

    Public Sub New(errMsg As String, [params] As String())
        MyBase.New(errMsg)
        _type = ExceptionTypeEnum.Critical
        TranslateMessage(Me, [params])
    End Sub

    Public Sub New(errMsg As String, Optional [params] As String() = Nothing, Optional innerException As Exception = Nothing)
        MyBase.New(errMsg, innerException)
        _type = ExceptionTypeEnum.Critical
        TranslateMessage(Me, [params])
    End Sub

    ''' <summary>
    ''' Returns 0 when the key is not found, because TranslateMessage never sets the field in that
    ''' case, and -1 when the key's first segment is not 8 characters long.
    ''' </summary>
    Public ReadOnly Property EventId As Integer
        Get
            Return _eventId
        End Get
    End Property

    Public ReadOnly Property Type As ExceptionTypeEnum
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property MessageInfo As String
        Get
            Return _msgInfo
        End Get
    End Property

    Public ReadOnly Property IsKnown As Boolean
        Get
            Return _isKnown
        End Get
    End Property

    Public ReadOnly Property IsSystemException As Boolean
        Get
            Return _isSystemException
        End Get
    End Property

    Public Function GetAllMessages() As String
        Dim msg As String = MessageInfo
        If (InnerException IsNot Nothing) Then
            msg = GetInnerExceptionMessage(InnerException, msg)
        End If
        Return msg
    End Function

    Private Sub TranslateMessage(ex As JallevexException, [params] As String())
        Dim severity As String
        ' The exception's Message is used as the resource name; a Nothing result marks the key as
        ' unknown, and the raw key is then shown inside the fallback text.
        Dim allMsg As String = My.Resources.ResourceManager.GetString(ex.Message)
        If (allMsg Is Nothing) Then
            allMsg = "MESSAGE NOT FOUND [" & ex.Message & "]"
            _isKnown = False
        Else
            Dim msgs As String() = Split(ex.Message, "_")

            ' Example: for the key "AB01234W_x", the first segment "AB01234W" gives the prefix
            ' "AB", the event id 1234 from characters 2 to 6, and the severity "W", which maps to
            ' Warning.
            Dim evt As String = msgs(0)
            If (evt.Length = 8) Then
                _eventId = CShort(evt.Substring(2, 5))
                severity = evt.Substring(7, 1)
                Dim prefix As String = evt.Substring(0, 2)

                ' An unlisted letter leaves the type as Critical.
                Select Case severity
                    Case "W"
                        _type = ExceptionTypeEnum.Warning
                    Case "I"
                        _type = ExceptionTypeEnum.Info
                    Case "L"
                        _type = ExceptionTypeEnum.LogicError
                    Case "E"
                        _type = ExceptionTypeEnum.Critical
                    Case "X"
                        _type = ExceptionTypeEnum.FatalAndStop
                    Case "S"
                        _type = ExceptionTypeEnum.Security
                End Select

                If (prefix = "SE") Then
                    _isSystemException = True
                End If
            Else
                _eventId = -1
                _type = ExceptionTypeEnum.Critical
                _isSystemException = False
            End If
            _isKnown = True

            ' Each "{i}" placeholder is replaced by the parameter at index i, and a Nothing
            ' parameter becomes empty text. Placeholders with no matching parameter stay in the
            ' text, and parameters are ignored when the key is unknown.
            If ([params] IsNot Nothing AndAlso [params].Length > 0) Then
                For i As Integer = 0 To [params].Length - 1
                    Dim val As String = [params](i)
                    If (val Is Nothing) Then
                        val = ""
                    End If
                    allMsg = allMsg.Replace("{" & i & "}", val)
                Next
            End If
        End If

        _msgInfo = allMsg
    End Sub

    ''' <summary>
    ''' Recursion puts each inner exception's text on its own line, ordered from outermost to
    ''' innermost. Nested JallevexExceptions add their translated text rather than their key.
    ''' </summary>
    Private Function GetInnerExceptionMessage(ex As Exception, message As String) As String
        If (TypeOf ex Is JallevexException) Then
            message &= vbCrLf & DirectCast(ex, JallevexException).MessageInfo
        Else
            message &= vbCrLf & ex.Message
        End If
        If (ex.InnerException IsNot Nothing) Then
            message = GetInnerExceptionMessage(ex.InnerException, message)
        End If
        Return message
    End Function

    Public Function ShowMessageBox(title As String, Optional buttons As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        Dim style As MsgBoxStyle

        Select Case _type
            Case ExceptionTypeEnum.Critical, ExceptionTypeEnum.LogicError, ExceptionTypeEnum.Security, ExceptionTypeEnum.FatalAndStop
                style = MsgBoxStyle.Critical
            Case ExceptionTypeEnum.Warning
                style = MsgBoxStyle.Exclamation
            Case ExceptionTypeEnum.Info
                style = MsgBoxStyle.Information
            Case Else
                style = MsgBoxStyle.Question
        End Select

        ' The caller's button flags are ORed with the icon style, so the icon comes only from the
        ' severity.
        Return MsgBox(Me.GetAllMessages(), buttons Or style, title)
    End Function

End Class
