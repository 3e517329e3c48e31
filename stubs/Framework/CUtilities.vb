' Stand-in for the outside library Framework (not to be had): the small helpers src/ calls, each
' written from its callers.

Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

Namespace Framework

    ''' <summary>Reads a column; NULL gives the unset marker (MinValue, or "" for text).</summary>
    Public Class CAdoData
        Private Shared Function Read(ByVal value As Object, ByVal unset As Object, ByVal convert As Func(Of Object, Object)) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return unset
            Return convert(value)
        End Function

        Public Shared Function GetInt(ByVal dr As IDataReader, ByVal name As String) As Integer
            Return GetInt(dr(name))
        End Function
        Public Shared Function GetInt(ByVal dr As DataRow, ByVal name As String) As Integer
            Return GetInt(dr(name))
        End Function
        Public Shared Function GetInt(ByVal dr As DataRow, ByVal index As Integer) As Integer
            Return GetInt(dr(index))
        End Function
        Private Shared Function GetInt(ByVal value As Object) As Integer
            Return CInt(Read(value, Integer.MinValue, Function(v) Convert.ToInt32(v)))
        End Function

        Public Shared Function GetLong(ByVal dr As IDataReader, ByVal name As String) As Long
            Return GetLong(dr(name))
        End Function
        Public Shared Function GetLong(ByVal dr As DataRow, ByVal name As String) As Long
            Return GetLong(dr(name))
        End Function
        Private Shared Function GetLong(ByVal value As Object) As Long
            Return CLng(Read(value, Long.MinValue, Function(v) Convert.ToInt64(v)))
        End Function

        Public Shared Function GetByte(ByVal dr As IDataReader, ByVal name As String) As Byte
            Return GetByte(dr(name))
        End Function
        Public Shared Function GetByte(ByVal dr As DataRow, ByVal name As String) As Byte
            Return GetByte(dr(name))
        End Function
        Private Shared Function GetByte(ByVal value As Object) As Byte
            Return CByte(Read(value, Byte.MinValue, Function(v) Convert.ToByte(v)))
        End Function

        Public Shared Function GetDec(ByVal dr As IDataReader, ByVal name As String) As Decimal
            Return GetDec(dr(name))
        End Function
        Public Shared Function GetDec(ByVal dr As DataRow, ByVal name As String) As Decimal
            Return GetDec(dr(name))
        End Function
        Public Shared Function GetDec(ByVal dr As DataRow, ByVal index As Integer) As Decimal
            Return GetDec(dr(index))
        End Function
        Private Shared Function GetDec(ByVal value As Object) As Decimal
            Return CDec(Read(value, Decimal.MinValue, Function(v) Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Public Shared Function GetDate(ByVal dr As IDataReader, ByVal name As String) As Date
            Return GetDate(dr(name))
        End Function
        Public Shared Function GetDate(ByVal dr As DataRow, ByVal name As String) As Date
            Return GetDate(dr(name))
        End Function
        Private Shared Function GetDate(ByVal value As Object) As Date
            Return CDate(Read(value, Date.MinValue, Function(v) Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Public Shared Function GetBool(ByVal dr As IDataReader, ByVal name As String) As Boolean
            Return GetBool(dr(name))
        End Function
        Public Shared Function GetBool(ByVal dr As DataRow, ByVal name As String) As Boolean
            Return GetBool(dr(name))
        End Function
        Private Shared Function GetBool(ByVal value As Object) As Boolean
            Return CBool(Read(value, False, Function(v) Convert.ToBoolean(v)))
        End Function

        Public Shared Function GetStr(ByVal dr As IDataReader, ByVal name As String) As String
            Return GetStr(dr(name))
        End Function
        Public Shared Function GetStr(ByVal dr As DataRow, ByVal name As String) As String
            Return GetStr(dr(name))
        End Function
        Private Shared Function GetStr(ByVal value As Object) As String
            Return CStr(Read(value, String.Empty, Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Public Shared Function GetBytes(ByVal dr As IDataReader, ByVal name As String) As Byte()
            Return CType(Read(dr(name), Nothing, Function(v) v), Byte())
        End Function
        Public Shared Function GetBytes(ByVal dr As DataRow, ByVal name As String) As Byte()
            Return CType(Read(dr(name), Nothing, Function(v) v), Byte())
        End Function
    End Class

    ''' <summary>The process-wide cache; Set with Nothing removes the entry.</summary>
    Public Class CCache
        Public Shared Function [Get](ByVal key As String) As Object
            Return Web.HttpRuntime.Cache.Get(key)
        End Function

        Public Shared Sub [Set](ByVal key As String, ByVal value As Object)
            If value Is Nothing Then
                Web.HttpRuntime.Cache.Remove(key)
            Else
                Web.HttpRuntime.Cache.Insert(key, value)
            End If
        End Sub

        ''' <summary>Keeps value for the given time from now.</summary>
        Public Shared Sub [Set](ByVal key As String, ByVal value As Object, ByVal expiresAfter As TimeSpan)
            If value Is Nothing Then
                Web.HttpRuntime.Cache.Remove(key)
            Else
                Web.HttpRuntime.Cache.Insert(key, value, Nothing, DateTime.UtcNow.Add(expiresAfter), Web.Caching.Cache.NoSlidingExpiration)
            End If
        End Sub
    End Class

    ''' <summary>Reads and writes a named property of every item in a list.</summary>
    Public Class CReflection
        Private Shared Function Value(ByVal item As Object, ByVal propertyName As String) As Object
            Return item.GetType().GetProperty(propertyName).GetValue(item, Nothing)
        End Function

        Public Shared Function HaveSameValue(ByVal list As System.Collections.IList, ByVal propertyName As String) As Boolean
            For Each item As Object In list
                If Not Object.Equals(Value(item, propertyName), Value(list(0), propertyName)) Then Return False
            Next
            Return True
        End Function

        Public Shared Sub SetSameValue(ByVal list As System.Collections.IList, ByVal propertyName As String, ByVal value As Object)
            For Each item As Object In list
                item.GetType().GetProperty(propertyName).SetValue(item, value, Nothing)
            Next
        End Sub

        ''' <summary>Compares two items by a named property, ascending or descending.</summary>
        Public Class GenericSortBy
            Implements System.Collections.IComparer

            Private ReadOnly m_propertyName As String
            Private ReadOnly m_descending As Boolean

            Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As System.Collections.IList)
                m_propertyName = propertyName
                m_descending = descending
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim result As Integer = System.Collections.Comparer.Default.Compare(Value(x, m_propertyName), Value(y, m_propertyName))
                Return If(m_descending, -result, result)
            End Function
        End Class
    End Class

    Public Class CUtilities
        ''' <summary>One page of a list (pageIndex counts from 0).</summary>
        Public Shared Function Page(ByVal list As System.Collections.IList, ByVal pageSize As Integer, ByVal pageIndex As Integer) As System.Collections.IList
            Dim result As New System.Collections.ArrayList()
            For i As Integer = pageSize * pageIndex To Math.Min(list.Count, pageSize * (pageIndex + 1)) - 1
                result.Add(list(i))
            Next
            Return result
        End Function

        ''' <summary>"3 tracks", "1 track", or zeroText when there are none and it is given.</summary>
        Public Shared Function CountSummary(ByVal list As System.Collections.ICollection, ByVal unit As String, Optional ByVal zeroText As String = Nothing) As String
            If list.Count = 0 AndAlso zeroText IsNot Nothing Then Return zeroText
            Return list.Count & " " & unit & If(list.Count = 1, "", "s")
        End Function

        ''' <summary>"Name (3)", or "Name (3 products)" with a unit.</summary>
        Public Shared Function NameAndCount(ByVal name As String, ByVal list As System.Collections.ICollection, Optional ByVal unit As String = Nothing) As String
            Return name & " (" & If(unit Is Nothing, list.Count.ToString(), CountSummary(list, unit)) & ")"
        End Function

        ''' <summary>A byte count in B, KB, MB or GB.</summary>
        Public Shared Function FileSize(ByVal bytes As Long) As String
            Dim units As String() = {"B", "KB", "MB", "GB"}
            Dim size As Double = bytes
            Dim i As Integer = 0
            While size >= 1024 AndAlso i < units.Length - 1
                size /= 1024
                i += 1
            End While
            Return If(i = 0, bytes & " B", size.ToString("0.#") & " " & units(i))
        End Function

        ''' <summary>The items of a list written with commas, semicolons or line breaks, trimmed.</summary>
        Public Shared Function StringToListStr(ByVal s As String) As List(Of String)
            Dim list As New List(Of String)
            If s Is Nothing Then Return list
            For Each part As String In s.Split(New Char() {","c, ";"c, ControlChars.Cr, ControlChars.Lf})
                If part.Trim().Length > 0 Then list.Add(part.Trim())
            Next
            Return list
        End Function

        ''' <summary>Text of at most length characters; a cut one ends in "...".</summary>
        Public Shared Function Truncate(ByVal s As String, Optional ByVal length As Integer = 50) As String
            If s Is Nothing OrElse s.Length <= length Then Return s
            Return s.Substring(0, length - 3) & "..."
        End Function
    End Class

    ''' <summary>Text for a textbox; an unset (MinValue) number gives "".</summary>
    Public Class CTextbox
        Public Shared Function SetMoney(ByVal value As Decimal) As String
            Return If(value = Decimal.MinValue, String.Empty, value.ToString("C"))
        End Function

        Public Shared Function SetNumber(ByVal value As Integer) As String
            Return If(value = Integer.MinValue, String.Empty, value.ToString())
        End Function
    End Class

    ''' <summary>Gzip compression of byte arrays.</summary>
    Public Class CBinary
        Public Shared Function Zip(ByVal data As Byte()) As Byte()
            Using ms As New MemoryStream()
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    gz.Write(data, 0, data.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function Unzip(ByVal data As Byte()) As Byte()
            Using gz As New GZipStream(New MemoryStream(data), CompressionMode.Decompress), ms As New MemoryStream()
                gz.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class

    ''' <summary>Settings from the application's appSettings.</summary>
    Public Class CConfigBase
        Protected Shared Function Config(ByVal key As String, ByVal defaultValue As String) As String
            Return If(Configuration.ConfigurationManager.AppSettings(key), defaultValue)
        End Function

        ''' <summary>Throws when the setting is missing.</summary>
        Protected Shared Function ConfigOrEx(ByVal key As String) As String
            Dim value As String = Configuration.ConfigurationManager.AppSettings(key)
            If value Is Nothing Then Throw New Exception("Missing setting '" & key & "' in the config file")
            Return value
        End Function

        Protected Shared Function ConfigBool(ByVal key As String, ByVal defaultValue As Boolean) As Boolean
            Dim value As String = Config(key, Nothing)
            Return If(value Is Nothing, defaultValue, Boolean.Parse(value))
        End Function
    End Class

    ''' <summary>A text with [Tag] placeholders, filled by Replace; Reset brings the text back.</summary>
    Public Class CTemplate
        Private m_original As String = String.Empty
        Private m_text As String = String.Empty

        Public Sub Initialise(ByVal text As String)
            m_original = If(text, String.Empty)
            m_text = m_original
        End Sub

        Public Sub Replace(ByVal tag As String, ByVal value As String)
            m_text = m_text.Replace("[" & tag & "]", value)
        End Sub

        Public Sub Reset()
            m_text = m_original
        End Sub

        Public ReadOnly Property Template() As String
            Get
                Return m_text
            End Get
        End Property
    End Class

End Namespace
