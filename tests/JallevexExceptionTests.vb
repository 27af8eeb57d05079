''' <summary>
''' Checks how JallevexException turns a message key into its data. The text is looked up with its
''' arguments filled in, and the event id comes from the key's digits. The type is LogicError for
''' the L key and Critical for the E key. A key that isn't known gives "MESSAGE NOT FOUND", event id
''' 0 and Critical. GetAllMessages joins the texts of the whole chain, outermost first, one per
''' line.
''' </summary>
Public Class JallevexExceptionTests
    <Fact>
    Public Sub KeyGivesTextEventIdAndType()
        Dim ex As New JallevexException("SE01081L_SQL_ISOLEVEL_UNKNOWN", {"Snapshot"})
        Assert.Equal("Neznámá úroveň izolace transakce: Snapshot.", ex.MessageInfo)
        Assert.Equal(1081, ex.EventId)
        Assert.Equal(ExceptionTypeEnum.LogicError, ex.Type)
        Assert.True(ex.IsKnown AndAlso ex.IsSystemException)
        Assert.Equal(ExceptionTypeEnum.Critical, New JallevexException("SE01050E_SQL_SCALAR_ERROR").Type)
    End Sub

    <Fact>
    Public Sub UnknownKeyIsSaidSo()
        Dim ex As New JallevexException("XX_NEZNAMY")
        Assert.Equal("MESSAGE NOT FOUND [XX_NEZNAMY]", ex.MessageInfo)
        Assert.False(ex.IsKnown)
        Assert.Equal(0, ex.EventId)
        Assert.Equal(ExceptionTypeEnum.Critical, ex.Type)
    End Sub

    <Fact>
    Public Sub AllMessagesListTheInnerOnesALineEach()
        Dim inner As New JallevexException("SE01081L_SQL_ISOLEVEL_UNKNOWN", {"Chaos"}, New InvalidOperationException("vnitřní"))
        Dim ex As New JallevexException("SE01083E_SQL_TRAN_BEGIN_FAILED",, inner)
        Assert.Equal("Nepodařilo se zahájit transakci." & vbCrLf & "Neznámá úroveň izolace transakce: Chaos." & vbCrLf & "vnitřní", ex.GetAllMessages())
    End Sub
End Class
