Imports System.Xml.Linq
Imports Framework
Imports Xunit

''' <summary>The audit trail of audited entities in tblAudit (the error log is tested with the order e-mail).</summary>
Public Class AuditTests
    Inherits DbTest

    ''' <summary>The XML of one change, or Nothing when the column is NULL.</summary>
    Private Shared Function Xml(ByVal table As String, ByVal action As String, ByVal column As String) As XElement
        Dim value As Object = Scalar("SELECT " & column & " FROM tblAudit WHERE AuditTable = '" & table & "' AND AuditAction = '" & action & "'")
        Return If(value Is DBNull.Value, Nothing, XElement.Parse(CStr(value)))
    End Function

    ''' <summary>Insert, Update and Delete recorded in that order, with field going first, then second.</summary>
    Private Shared Sub AssertTrail(ByVal table As String, ByVal key As String, ByVal field As String, ByVal first As String, ByVal second As String)
        Assert.Equal("Insert,Update,Delete", Scalar("SELECT group_concat(AuditAction) FROM (SELECT AuditAction FROM tblAudit WHERE AuditTable = '" & table & "' AND AuditKey = '" & key & "' ORDER BY tblAuditId)"))
        Assert.Null(Xml(table, "Insert", "AuditBefore"))
        Assert.Equal(first, Xml(table, "Insert", "AuditAfter").Element(field).Value)
        Assert.Equal(first, Xml(table, "Update", "AuditBefore").Element(field).Value)
        Assert.Equal(second, Xml(table, "Update", "AuditAfter").Element(field).Value)
        Assert.Equal(second, Xml(table, "Delete", "AuditBefore").Element(field).Value)
        Assert.Null(Xml(table, "Delete", "AuditAfter"))
    End Sub

    <Fact>
    Public Sub SavingChangingAndDeletingAnAuditedEntityRecordsEachChange()
        Dim b As New CButton() With {.ButtonName = "Gold", .ButtonPaypalCode = "G1", .ButtonPrice = 10D}
        b.Save()
        b.ButtonPrice = 20D
        b.Save()
        b.Delete()
        AssertTrail("tblMcm_Buttons", CStr(b.ButtonId), "ButtonPrice", "10", "20")
        Assert.Equal("CButton", Xml("tblMcm_Buttons", "Insert", "AuditAfter").Name.LocalName)
    End Sub

    <Fact>
    Public Sub ProductsAndTheirTopicLinksAreAuditedAlsoWhenADeleteTakesTheLinksWithIt()
        Dim p As New CProduct() With {.ProductTypeId = 2, .ProductName = "Track"}
        p.Save()
        Dim t As New CTopic() With {.TopicName = "Prayer"}
        t.Save()
        Dim link As New CProductTopic() With {.PTProductId = p.ProductId, .PTTopicId = t.TopicId}
        link.Save()
        link.Save()

        ' A change saved in a transaction that is rolled back leaves no audit row either.
        p.ProductName = "Lost"
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Dim tx As IDbTransaction = conn.BeginTransaction()
            p.Save(tx)
            tx.Rollback()
        Finally
            conn.Close()
        End Try
        p.ProductName = "Track 1"
        p.Save()
        p.Delete()

        AssertTrail("tblSyravia_Products", CStr(p.ProductId), "ProductName", "Track", "Track 1")
        AssertTrail("tblMcm_ProductTopics", p.ProductId & "," & t.TopicId, "PTTopicId", CStr(t.TopicId), CStr(t.TopicId))
    End Sub
End Class
