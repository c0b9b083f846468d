' Provides the same XML persistence helpers for settings objects as the AppSettings namespace:
' XmlSerializer to and from a file or a string, with folder helpers. The generic loaders create a
' default instance of the requested type and return it unchanged if the file cannot be opened or
' the XML cannot be deserialized. The serializer's type comes from the object itself, so the
' runtime type decides the XML shape.
Imports System.IO
Imports System.Xml.Serialization

Namespace lorvotiaLegacy
Public Class Settings
    Private Shared strPAth As String
    Public Shared ReadOnly Property BasePath() As String
        Get
            Dim path As String = AppDomain.CurrentDomain.BaseDirectory
            Dim ss As String() = path.Split(New String() {"\"}, StringSplitOptions.None)
            ' With a base directory of C:\tool\bin\, the split yields C:, tool, bin and a final
            ' empty string. Element upper-bound minus one is bin, so bin\ is removed, leaving
            ' C:\tool\.
            path = path.Replace(ss(ss.GetUpperBound(0) - 1) & "\", "")
            Return path
        End Get
    End Property

    Public Shared Sub CheckCreate(ByVal strPath As String)
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
    End Sub

    Public Shared Sub SaveSettings(ByVal ObjectToSave As Object, ByVal filename As String)
        Dim theType As Type = ObjectToSave.GetType
        Dim fileser As New XmlSerializer(theType)
        ' An existing file is truncated and rewritten, while concurrent readers are still allowed.
        Using writefile As New IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
            fileser.Serialize(writefile, ObjectToSave)
        End Using
    End Sub

    Public Shared Function LoadSettings(Of ObjectType As New)(ByVal filename As String) As ObjectType
        Dim fs As FileStream = Nothing
        Dim settingsObject As ObjectType = New ObjectType()
        Dim theType As Type = settingsObject.GetType
        Dim fileser As New XmlSerializer(theType)
        Try
            ' FileShare.ReadWrite lets the file be opened even while another handle is writing it.
            ' Open, read and parse errors are all swallowed in favour of the default instance.
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            settingsObject = CType(fileser.Deserialize(fs), ObjectType)
        Catch ex As Exception
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
        Return settingsObject
    End Function

    Public Shared Function SerialiseSettings(ByVal ObjectToSave As Object) As String
        Dim theType As Type = ObjectToSave.GetType
        Dim fileser As New XmlSerializer(theType)
        Dim sw As New StringWriter

        ' A StringWriter reports UTF-16, so the XML declaration in the returned string names
        ' utf-16.
        fileser.Serialize(sw, ObjectToSave)
        SerialiseSettings = sw.ToString
        sw.Close()
    End Function

    Public Shared Function DeSerialiseSettings(Of ObjectType As New)(ByVal XmlString As String) As ObjectType
        Dim settingsObject As ObjectType = New ObjectType()
        Dim theType As Type = settingsObject.GetType
        Dim fileser As New XmlSerializer(theType)
        Dim Reader As New StringReader(XmlString)
        Try
            settingsObject = CType(fileser.Deserialize(Reader), ObjectType)
        Catch ex As Exception

        Finally
            Reader.Close()
        End Try

        Return settingsObject

    End Function

End Class
End Namespace
