' Saves and loads settings objects as XML with XmlSerializer, either to a file
' (SaveSettings/LoadSettings) or to a string (SerialiseSettings/DeSerialiseSettings), and has
' helpers to find the application's parent folder and create folders. Both loaders need a type
' with a parameterless constructor. They build a default instance first and keep it when opening
' or parsing fails, so a missing or malformed source gives defaults instead of an exception.
Imports System.IO
Imports System.Xml.Serialization

Namespace AppSettings
Public Class Settings
    Private Shared strPAth As String
    Public Shared ReadOnly Property BasePath() As String
        Get
            ' BaseDirectory ends with a backslash, so the last split element is empty and the one
            ' before it is the innermost folder. That name plus its backslash is removed:
            ' C:\app\bin\ splits into C:, app, bin and an empty string, so bin\ goes and C:\app\
            ' is returned.
            Dim path As String = AppDomain.CurrentDomain.BaseDirectory
            Dim ss As String() = path.Split(New String() {"\"}, StringSplitOptions.None)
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
        ' FileMode.Create replaces any existing file, and FileShare.Read lets other readers open
        ' it while it is being written.
        Using writefile As New IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
            fileser.Serialize(writefile, ObjectToSave)
        End Using
    End Sub

    Public Shared Function LoadSettings(Of ObjectType As New)(ByVal filename As String) As ObjectType
        Dim fs As FileStream = Nothing
        Dim settingsObject As ObjectType = New ObjectType()
        Dim theType As Type = settingsObject.GetType
        Dim fileser As New XmlSerializer(theType)
        ' Any exception, such as a missing file or XML that does not match the type, is swallowed,
        ' and the default instance created above is returned.
        Try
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
