' Streams crawled pages to and from workingFolder\data\spider-data.json as one JSON array. Writing
' runs Startwriting, then writeObject once per page (serialized by a lock so several threads may
' call it), then FinishWriting to close the array. Reading runs StartReading, then read until it
' returns False, exposing each page in turn through currentPage, then finishReading.
Imports Newtonsoft.Json

Public Class JsonStreamManager
    Private _workingFolder As String
    Private _serializer As New JsonSerializer
    Private _writer As System.IO.StreamWriter
    Private _fileDestination As String
    Private _fileSource As String

    Public Event ObjectRead(page As Url.pageUrlResponse)
    Public Event ObjectReadComplete()

    Private _currentPage As Url.pageUrlResponse


    Public Sub New(workingFolder As String)
        _workingFolder = workingFolder
    End Sub

    Public ReadOnly Property currentPage As Url.pageUrlResponse
        Get
            Return _currentPage
        End Get
    End Property

    Public Sub StartReading()
        _fileSource = _workingFolder & "\data\spider-data.json"
        fs = System.IO.File.Open(_fileSource, IO.FileMode.Open)
        sr = New System.IO.StreamReader(fs)
        reader = New Newtonsoft.Json.JsonTextReader(sr)

    End Sub

    Public ReadOnly Property read As Boolean
        Get
            ' Skips tokens until an object starts; Deserialize consumes that whole object, so
            ' nested objects are never reached as separate pages.
            Do While reader.Read()

                If reader.TokenType = JsonToken.StartObject Then
                    _currentPage = _serializer.Deserialize(Of Url.pageUrlResponse)(reader)
                    Return True
                End If

            Loop
            Return False
        End Get
    End Property
    Public Sub finishReading()
        If Not fs Is Nothing Then
            fs.Dispose()
        End If
        If Not sr Is Nothing Then
            sr.Dispose()
        End If
        If Not reader Is Nothing Then
            reader.Close()
        End If

    End Sub

    Public Sub FinishWriting()
        If Not _writer Is Nothing Then
            ' The file only parses once the array is closed here, and Close also flushes any
            ' objects still buffered.
            _writer.Write("]")
            _writer.Close()
            _writer.Dispose()
        End If
    End Sub

    Public Sub flushWriter()
        _writer.Flush()
    End Sub

    Public Sub Startwriting()
        _fileDestination = _workingFolder & "\data\"
        CheckCreate(_fileDestination)
        _fileDestination += "spider-data.json"


        _writer = New System.IO.StreamWriter(_fileDestination)

        _writer.Write("[")
        isFirstObject = True
    End Sub
    Private isFirstObject As Boolean = True
    Dim fs As System.IO.FileStream

    Dim sr As System.IO.StreamReader
    Dim reader As JsonTextReader

    Private writelock As New Object()
    Dim writecounter As Integer = 0
    Public Sub writeObject(page As Url.pageUrlResponse)
        SyncLock writelock
            ' A comma precedes every object except the first, which keeps the array valid JSON.
            If Not isFirstObject Then
                _writer.Write(",")
            End If
            _serializer.Serialize(_writer, page)
            isFirstObject = False

            writecounter += 1
            ' Flushes every 25 objects: after 60 writes, objects 51 to 60 stay buffered until
            ' flushWriter or FinishWriting.
            If writecounter >= 25 Then
                _writer.flush()
                writecounter = 0
            End If


        End SyncLock
    End Sub

    End Class
