Option Strict On

Imports Framework
Imports System.Web
Imports System.IO

''' <summary>
''' Represents a list of CPayment objects.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Partial Public Class CPaymentList
  Inherits List(Of CPayment)

#Region " Business Methods "

  Private m_ids As List(Of Integer)

  ' We need to maintain an index that maps ids to the objects in memory
  <NonSerialized()> _
  Private _index As Dictionary(Of Integer, CPayment)

  ''' <summary>
  ''' Search the list for all objects with matching name or id.
  ''' </summary>
  ''' <param name="nameOrId"> name or id to match </param>
  ''' <returns>list of matching CPayment objects</returns>
  ''' <remarks>
  ''' If the input is empty, then return the original (unmodified) list. 
  ''' </remarks>
  Public Function Search(ByVal nameOrId As String) As CPaymentList

    ' A null search term is treated as empty, so it returns this list rather than throwing on
    ' Trim.
    If IsNothing(nameOrId) Then nameOrId = String.Empty
    nameOrId = nameOrId.Trim.ToLower()
    ' The empty case returns this same instance, not a copy, so changes to the result change this
    ' list.
    If String.IsNullOrEmpty(nameOrId) Then
      ' Return the original unmodified list
      Return Me
    Else
      ' Search the list and return matches
      Dim result As New CPaymentList
      For Each obj As CPayment In Me
        If Match(nameOrId, obj) Then
          result.Add(obj)
        End If
      Next
      Return result
    End If
  End Function

  Private Function Match(ByVal name As String, ByVal obj As CPayment) As Boolean

    If Not String.IsNullOrEmpty(name) Then
      Dim id As Integer
      If Integer.TryParse(name, id) AndAlso obj.PaymentId = id Then Return True
      For Each s As String In New String() {obj.PaymentTransaction, obj.CustomerName, obj.CustomerEmail, obj.ProductName, _
                                            obj.PaymentItemName, obj.PaymentFirstName, obj.PaymentLastName, obj.PaymentMemo}
        If Not IsNothing(s) AndAlso s.ToLower.Contains(name) Then Return True
      Next
      Return False
    Else
      Return True
    End If
  End Function
#End Region

#Region " Data Access "


  Public Function Clone(ByVal target As CDataSrc) As CPaymentList

    Dim result As CPaymentList
    ' A remote source is cloned without a transaction; only a local connection gets one.
    If TypeOf target Is CDataSrcRemote Then
      result = Clone(target, Nothing)
    Else
      Dim conn As IDbConnection = target.Local.Connection
      Dim tx As IDbTransaction = conn.BeginTransaction()
      Try
        result = Clone(target, tx)
        tx.Commit()
      Catch
        tx.Rollback()
        Throw

      Finally
        ' Runs on success and on failure, so the connection is always closed after a local clone.
        conn.Close()
      End Try
    End If
    Return result
  End Function


  ''' <summary>
  ''' Clone list by copying objects to the target
  ''' and return the cloned list. Transactional.
  ''' </summary>
  ''' <param name="target"></param>
  ''' <remarks></remarks>
  Public Function Clone(ByVal target As CDataSrc, _
                        ByVal txOrNull As IDbTransaction) As CPaymentList


    Dim targetList As New CPaymentList(Me.Count)
    For Each obj As CPayment In Me
      targetList.Add(obj.Clone(target, txOrNull))
    Next
    Return targetList
  End Function

#End Region


#Region " Export to Excel "


  ''' <summary>
  ''' Saves list as CSV file.
  ''' </summary>
  Public Sub ExportToCsv(ByVal response As HttpResponse)
    ExportToCsv(response, "Payments.csv")
  End Sub

  Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
    ' Called before any row is written to the output stream.
    CDataSrc.ExportToCsv(response, fileName)
    Dim sw As New StreamWriter(response.OutputStream)
    ExportToCsv(sw)
    ' Flush before End so the buffered rows reach the response; End stops the rest of the page
    ' output.
    sw.Flush()
    response.End()
  End Sub

  Public Sub ExportToCsv(ByVal filePath As String)
    ' An existing file at this path is overwritten.
    Using sw As New StreamWriter(filePath)
      ExportToCsv(sw)
    End Using
  End Sub


  Protected Sub ExportToCsv(ByVal sw As StreamWriter)

    ' Header order must match the value order below, column for column.
    Dim headers() As String = {"PaymentId", "PaymentOrderId", "PaymentCode", "PaymentIsOk", "PaymentTransaction", "PaymentAmountSgd", "PaymentCreated"}
    CDataSrc.ExportToCsv(headers, sw)

    Dim values() As Object
    For Each obj As CPayment In Me
      values = New Object() {obj.PaymentId, obj.PaymentOrderId, obj.PaymentCode, obj.PaymentIsOk, obj.PaymentTransaction, obj.PaymentAmountSgd, obj.PaymentCreated}
      CDataSrc.ExportToCsv(values, sw)
    Next
  End Sub
#End Region


End Class
