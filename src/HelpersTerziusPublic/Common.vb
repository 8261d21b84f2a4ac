Namespace HelpersTerziusPublic
Public Class Common

    Public Shared Function ArrayToString(list As ArrayList, delimiter As String) As String
        ' String.Join calls ToString on each element and writes Nothing elements as empty text.
        Return String.Join(delimiter, list.ToArray())
    End Function

    ''' <summary>
    ''' A new GUID's hex digits without hyphens, cut to <paramref name="length"/> (32 at most).
    ''' </summary>
    Public Shared Function NewGUID(length As Integer) As String
        ' The "N" format gives 32 hex digits. Left returns all 32 when length is greater than that
        ' and "" for 0, so NewGUID(8) gives the first 8 digits. UpdateMultiRows uses 32 for new
        ' String keys.
        Return Left(Guid.NewGuid().ToString("N"), length)
    End Function
End Class

''' <summary>
''' File helpers: a failure puts its message into the error argument and returns Nothing or False.
''' </summary>
Public Class InOut

    ''' <summary>
    ''' On success e is left untouched; on failure the exception goes into e and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function ReadTextData(path As String, ByRef e As Exception) As String
        Try
            Return IO.File.ReadAllText(path)
        Catch ex As Exception
            e = ex
        End Try
        Return Nothing
    End Function

    Public Shared Function CopyFile(ByRef err As String, source As String, target As String) As Boolean
        Try
            ' True overwrites an existing target file.
            IO.File.Copy(source, target, True)
            Return True
        Catch ex As Exception
            err = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' On failure err takes the message and Nothing is returned, so callers should check for
    ''' Nothing before using the bytes.
    ''' </summary>
    Public Shared Function FileToByteArray(ByRef err As String, path As String) As Byte()
        Try
            Return IO.File.ReadAllBytes(path)
        Catch ex As Exception
            err = ex.Message
        End Try
        Return Nothing
    End Function

    Public Shared Function BytesToFile(ByRef err As String, bytes As Byte(), path As String) As Boolean
        Try
            ' WriteAllBytes replaces any existing file at that path.
            IO.File.WriteAllBytes(path, bytes)
            Return True
        Catch ex As Exception
            err = ex.Message
        End Try
        Return False
    End Function

    Public Shared Function DeleteDirectory(path As String) As Boolean
        Try
            ' Deletes recursively. Every failure, including a missing folder, returns False
            ' without any error text.
            IO.Directory.Delete(path, True)
            Return True
        Catch
        End Try
        Return False
    End Function

    Public Shared Function DeleteFile(path As String) As Boolean
        Try
            ' File.Delete does not throw for a missing file in an existing folder, so that case
            ' returns True.
            IO.File.Delete(path)
            Return True
        Catch
        End Try
        Return False
    End Function
End Class

Public Class Crypt
    Public Class MD5
        Public Enum MD5Format
            UpperHEXstring
        End Enum

        Public Shared Function MD5Hash(value As String, format As MD5Format) As String
            Using md = Security.Cryptography.MD5.Create()
                ' BitConverter gives pairs such as "AB-CD-…" for the 16 hash bytes; removing the
                ' hyphens leaves 32 upper-case hex digits of the UTF-8 input.
                Return BitConverter.ToString(md.ComputeHash(Text.Encoding.UTF8.GetBytes(value))).Replace("-", "")
            End Using
        End Function
    End Class
End Class

Public Class XML
    Public Class XmlBuilder
        Public Class XmlNodeAttribute
            Public Property Name As String
            Public Property Value As String

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' A document whose ChildNodes(0) is the XML declaration and ChildNodes(1) the root element.
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(rootName As String) As System.Xml.XmlDocument
            Dim doc As New System.Xml.XmlDocument
            ' The declaration must be the first node; XmlDocument rejects a declaration added
            ' after the root element.
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            doc.AppendChild(doc.CreateElement(rootName))
            Return doc
        End Function

        Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, value As String) As System.Xml.XmlNode
            ' This overload and the next both pass their attributes on as a list to the last
            ' overload, which does the work.
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute), value)
        End Function

        Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attribute As XmlNodeAttribute, value As String) As System.Xml.XmlNode
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, value)
        End Function

        Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attributes As List(Of XmlNodeAttribute), value As String) As System.Xml.XmlNode
            Dim node As System.Xml.XmlElement = doc.CreateElement(name)
            For Each a In attributes
                ' Attributes are set in list order; if a name appears twice, the later value
                ' replaces the earlier one.
                node.SetAttribute(a.Name, a.Value)
            Next
            ' Both "" and Nothing fail this test, so such a node gets no text and is written as an
            ' empty element.
            If value > "" Then node.InnerText = value
            ' AppendChild returns the new node, so callers can append children to it next.
            Return parent.AppendChild(node)
        End Function
    End Class
End Class
End Namespace
