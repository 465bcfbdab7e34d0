' Stand-in for the maker's HelpersObnorelPublic library, which can't be had: only the members this project calls.
Namespace HelpersObnorelPublic
    Public Module Data
        Private Function Transform(bytes As Byte(), key As String, encrypt As Boolean) As Byte()
            Dim aes = Security.Cryptography.Aes.Create()
            aes.Key = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(key))
            aes.IV = aes.Key.Take(16).ToArray
            Dim transformer = If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
            Return transformer.TransformFinalBlock(bytes, 0, bytes.Length)
        End Function

        Public Function SerializeObject(Of T)(obj As T, Optional encrypt As Boolean = False, Optional key As String = Nothing) As Byte()
            If obj Is Nothing Then Return Nothing
            Dim stream As New IO.MemoryStream
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, obj)
            Return If(encrypt, Transform(stream.ToArray, key, True), stream.ToArray)
        End Function

        Public Function SerializeList(Of T)(list As List(Of T), encrypt As Boolean, key As String) As Byte()
            Return SerializeObject(list, encrypt, key)
        End Function

        Public Function DeserializeObject(Of T)(bytes As Byte(), encrypt As Boolean, key As String) As T
            If encrypt Then bytes = Transform(bytes, key, False)
            Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(New IO.MemoryStream(bytes))
        End Function

        Public Function DataTableToList(Of T As New)(table As DataTable) As List(Of T)
            Dim list As New List(Of T)
            For Each row As DataRow In table.Rows
                Dim item As New T
                For Each column As DataColumn In table.Columns
                    Dim prop = GetType(T).GetProperty(column.ColumnName)
                    If prop IsNot Nothing AndAlso Not IsDBNull(row(column)) Then prop.SetValue(item, Convert.ChangeType(row(column), prop.PropertyType))
                Next
                list.Add(item)
            Next
            Return list
        End Function

        Public Function QueryStringToObject(Of T As New)(query As String, separator As String) As T
            Dim obj As New T
            For Each pair In Split(query, separator)
                Dim parts = Split(pair, "=", 2)
                Dim prop = GetType(T).GetProperty(parts(0).Trim, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                If prop IsNot Nothing AndAlso parts.Length = 2 Then prop.SetValue(obj, parts(1))
            Next
            Return obj
        End Function
    End Module

    Public Module InOut
        Public Function StreamToByteArray(stream As IO.Stream, length As Long) As Byte()
            Return New IO.BinaryReader(stream).ReadBytes(length)
        End Function
    End Module

    Public Module Common
        Public Enum Base64Coding
            Utf7
        End Enum

        Public Function ArrayToString(values As IEnumerable, separator As String, prefix As String, suffix As String) As String
            Return String.Join(separator, values.Cast(Of Object).Select(Function(value) prefix & value & suffix))
        End Function

        Public Function Base64Decode(value As String, coding As Base64Coding) As String
            Return Text.Encoding.UTF7.GetString(Convert.FromBase64String(value))
        End Function

        Public Function StringsEqual(first As Object, second As Object) As Boolean
            Return String.Equals(CStr(first), CStr(second), StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

    Public Module SQL2
        Public Enum OrderBY
            ASC
            DESC
        End Enum

        Private ReadOnly Property ConnectionString As String
            Get
                Return Web.Configuration.WebConfigurationManager.AppSettings("ConnectionString")
            End Get
        End Property

        Public Function SELECT_FROM_TABLE(table As String, columns As String, orderColumn As String, direction As OrderBY, where As String, limit As Integer) As DataTable
            Dim sql = "SELECT " & columns & " FROM " & table
            If where > "" Then sql &= " WHERE " & where
            If orderColumn > "" Then sql &= " ORDER BY " & orderColumn & " " & direction.ToString
            If limit > 0 Then sql &= " LIMIT " & limit
            Dim result As New DataTable
            Call New MySqlConnector.MySqlDataAdapter(sql, ConnectionString).Fill(result)
            Return result
        End Function

        Public Function SELECT_FROM_TABLE(table As String, where As String, orderColumn As String) As DataTable
            Return SELECT_FROM_TABLE(table, "*", orderColumn, OrderBY.ASC, where, 0)
        End Function

        Public Function DbIsAccessible() As Boolean
            Try
                Using connection As New MySqlConnector.MySqlConnection(ConnectionString)
                    connection.Open()
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
    End Module

    Public Module HTTP
        Public Enum ResponseType
            Download
        End Enum

        Public Sub ResponseBYTE(bytes As Byte(), fileName As String, type As ResponseType, contentType As String, Optional endResponse As Boolean = True)
            Dim response = Web.HttpContext.Current.Response
            response.ContentType = If(contentType, "application/octet-stream")
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.BinaryWrite(bytes)
            If endResponse Then response.End()
        End Sub

        Public Sub ResponseString(value As String)
            Web.HttpContext.Current.Response.Write(value)
            Web.HttpContext.Current.Response.End()
        End Sub
    End Module

    Namespace XML
        Public Class XmlNodeAttribute
            Public Name As String
            Public Value As String
            Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Module XmlBuilder
            Public Function XmlInitXmlDoc(rootName As String) As Global.System.Xml.XmlDocument
                Dim doc As New Global.System.Xml.XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            Public Function XmlAppendNode(doc As Global.System.Xml.XmlDocument, parent As Global.System.Xml.XmlNode, name As String, Optional attributes As List(Of XmlNodeAttribute) = Nothing) As Global.System.Xml.XmlNode
                Dim node = doc.CreateElement(name)
                For Each attribute In If(attributes, New List(Of XmlNodeAttribute))
                    node.SetAttribute(attribute.Name, attribute.Value)
                Next
                Return parent.AppendChild(node)
            End Function

            Public Sub XmlResponseToPage(doc As Global.System.Xml.XmlDocument)
                Web.HttpContext.Current.Response.ContentType = "text/xml"
                Web.HttpContext.Current.Response.Write(doc.OuterXml)
            End Sub
        End Module
    End Namespace

    Namespace Crypt
        Public Class MD5
            Public Enum MD5Format
                NoSeparators
            End Enum

            Public Shared Function MD5Hash(value As String, format As MD5Format) As String
                Dim hash = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(value))
                Return BitConverter.ToString(hash).Replace("-", "").ToLower
            End Function
        End Class

        Public Class AES
            Public Enum AESKeySize
                k256 = 256
            End Enum

            Private ReadOnly provider As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            Private ReadOnly textEncoding As Text.Encoding

            Sub New(key As String, iv As String, keySize As AESKeySize, mode As Security.Cryptography.CipherMode, encoding As Text.Encoding)
                provider.KeySize = keySize
                provider.Key = encoding.GetBytes(key)
                provider.IV = encoding.GetBytes(iv)
                provider.Mode = mode
                textEncoding = encoding
            End Sub

            Public Function DecryptData(base64 As String) As String
                Dim bytes = Convert.FromBase64String(base64)
                Return textEncoding.GetString(provider.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
            End Function
        End Class
    End Namespace
End Namespace
