' Maps result rows onto new objects through reflection, matching public property names to column
' names. ReadSchema stores the reader's column names, upper-cased, in a table that the
' reader-based populate methods consult to skip properties with no column. CreateEntityList and
' CreateEntity run ReadSchema for the caller. The DataRow overloads skip that check and read each
' property's column directly. The public populate methods swallow conversion failures, so a bad
' value leaves that property at its constructed default.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System

Namespace lorvotiaLegacy.data

    Public Class ORM

        ''' <summary>
        ''' Upper-cased column names of the last reader passed to ReadSchema; the values are unused
        ''' empty strings, and each ReadSchema call replaces the table.
        ''' </summary>
        Dim fields As Hashtable
        Public Sub ReadSchema(DataReader As IDataReader)
            fields = New Hashtable()
            Dim dt As DataTable = DataReader.GetSchemaTable()
            ' With no schema table the set stays empty, so the reader-based populate methods fill
            ' no property.
            If Not dt Is Nothing Then
                For Each field As DataRow In dt.Rows
                    Dim key As String = field(0).ToString().ToUpper()
                    ' Column 0 of a schema row holds the column name. A name seen twice, as from a
                    ' join returning two ID columns, is kept once instead of making Hashtable.Add
                    ' throw.
                    If Not ColExists(key) Then
                        fields.Add(field(0).ToString().ToUpper(), "")
                    End If
                Next
            End If

        End Sub

        Private Function ColExists(ByVal ColumnName As String) As Boolean
            ' Hashtable compares keys case-sensitively, so upper-casing both sides lets property
            ' RatingId match a column named ratingid or RATINGID.
            Return fields.ContainsKey(ColumnName.ToUpper())

        End Function

        Public Function CreateEntityList(Of ObjectType As New)(reader As IDataReader) As List(Of ObjectType)
            Dim list As New List(Of ObjectType)()
            Me.ReadSchema(reader)
            Do While reader.Read

                list.Add(PopulateEntity(Of ObjectType)(reader))
            Loop
            Return list
        End Function

        Public Function CreateEntityList(Of ObjectType As New)(rows() As DataRow) As List(Of ObjectType)
            Dim list As New List(Of ObjectType)()
            For Each row As DataRow In rows
                list.Add(PopulateEntity(Of ObjectType)(row))
            Next
            Return list
        End Function


        Private Function CreateEntityList(Of ListType As {New},
                                         ObjectType As New)(ByVal reader As IDataReader) As ListType
            Dim list As IList = New ListType()
            Me.ReadSchema(reader)
            Do While reader.Read()
                list.Add(PopulateEntity(Of ObjectType)(reader))
            Loop
            Return DirectCast(list, ListType)
        End Function

        ''' <summary>
        ''' Only the first row is read. With no row the result is ObjectType's default, which is
        ''' Nothing for a class.
        ''' </summary>
        Public Function CreateEntity(Of ObjectType As New)(rd As IDataReader) As ObjectType
            Dim retval As ObjectType = Nothing
            If rd.Read Then
                Me.ReadSchema(rd)
                retval = Me.PopulateEntity(Of ObjectType)(rd)
            End If
            Return retval
        End Function

        Private Function PopulateEntity1(Of ObjectType As New)(ByVal rd As IDataReader) As ObjectType
            Dim retval As New ObjectType()
            Dim p() As PropertyInfo = GetType(ObjectType).GetProperties
            For Each prop As PropertyInfo In p
                If ColExists(prop.Name) Then
                    Dim val As Object = SafeRead(Of Object)(prop.Name, rd, Nothing)
                    If Not val Is Nothing Then
                        Try
                            If val.GetType Is GetType(DateTime) And prop.PropertyType Is GetType(String) Then
                                Dim dateStr As Date = CDate(val)
                                prop.SetValue(retval, dateStr.ToString("yyyy/MM/dd"), Nothing)
                            Else
                                prop.SetValue(retval, val, Nothing)
                            End If

                        Catch ex As Exception
                            Throw New Exception(ex.Message & " " & prop.Name)
                        End Try

                    End If
                End If

            Next
            Return retval
        End Function

        ''' <summary>
        ''' Every public property needs a column, because row(prop.Name) is read outside the Try and
        ''' a missing column throws ArgumentException. A DBNull value is not Nothing, so it reaches
        ''' SetValue; for a typed property that call fails and the property keeps its default.
        ''' </summary>
        Public Function PopulateEntity(Of ObjectType As New)(row As DataRow) As ObjectType

            Dim retval As New ObjectType()
            Dim p() As PropertyInfo = GetType(ObjectType).GetProperties
            For Each prop As PropertyInfo In p

                Dim val As Object = row(prop.Name)

                If Not val Is Nothing Then

                    If (val Is Nothing) Then
                        If (prop.PropertyType Is GetType(DateTime)) Then


                        End If

                    Else

                        ' Any exception from here on is swallowed, leaving the property at its
                        ' constructed value.
                        Try
                            Dim type As Type = val.GetType
                            ' A DateTime goes into a String property as yyyy/MM/dd text, where the
                            ' slash is the current culture's date separator.
                            If type Is GetType(DateTime) And prop.PropertyType Is GetType(String) Then
                                Dim dateStr As Date = CDate(val)
                                prop.SetValue(retval, dateStr.ToString("yyyy/MM/dd"), Nothing)
                            ElseIf type Is GetType(Guid) And prop.PropertyType Is GetType(String) Then
                                prop.SetValue(retval, val.ToString, Nothing)
                            Else
                                prop.SetValue(retval, val, Nothing)
                            End If


                        Catch ex As Exception
                        End Try

                    End If
                End If

            Next
            Return retval
        End Function


        ''' <summary>
        ''' Properties with no column in the last schema are skipped, so ReadSchema must have run on
        ''' this reader. SafeRead turns DBNull into Nothing, which leaves the property untouched.
        ''' </summary>
        Public Function PopulateEntity(Of ObjectType As New)(rd As IDataReader) As ObjectType
            Dim retval As New ObjectType()
            Dim p() As PropertyInfo = GetType(ObjectType).GetProperties
            For Each prop As PropertyInfo In p
                If ColExists(prop.Name) Then
                    Dim val As Object = SafeRead(Of Object)(prop.Name, rd, Nothing)

                    If val Is Nothing Then
                        If prop.PropertyType Is GetType(DateTime) Then

                        End If

                    Else


                        Try

                            Dim type As Type = val.GetType

                            ' Unlike the DataRow overload, a DateTime becomes the culture's
                            ' default date and time text, not the fixed yyyy/MM/dd form.
                            If (type Is GetType(DateTime)) And (prop.PropertyType Is GetType(String)) Then
                                If Not val Is Nothing Then
                                    prop.SetValue(retval, val.ToString, Nothing)
                                End If

                            ElseIf (type Is GetType(String)) And (prop.PropertyType Is GetType(Guid)) Then
                                ' Text that is not a valid Guid throws here, and the property
                                ' stays unset.
                                prop.SetValue(retval, New Guid(val.ToString), Nothing)

                            ElseIf (type Is GetType(Guid)) And (prop.PropertyType Is GetType(String)) Then
                                prop.SetValue(retval, val.ToString, Nothing)

                            ElseIf (prop.PropertyType Is GetType(Boolean)) Then
                                ' Convert.ToBoolean takes a Boolean, a number, or the text "True" or
                                ' "False" in any case. Other text throws, leaving the default.
                                prop.SetValue(retval, Convert.ToBoolean(val), Nothing)

                            Else
                                prop.SetValue(retval, val, Nothing)
                            End If


                        Catch ex As Exception
                        End Try
                    End If
                End If

            Next
            Return retval
        End Function

        ''' <summary>
        ''' Reads key/value rows: each configItem names a property, matched case-sensitively by
        ''' GetProperty, and configvalue holds its value. Names with no property are skipped and the
        ''' reader is read to its end. Conversion errors are not caught, so they propagate.
        ''' </summary>
        Private Function PopulateSerialEntity(Of ObjectType As New)(rd As IDataReader) As ObjectType
            Dim retval As New ObjectType()
            Dim t As Type
            t = retval.GetType
            While rd.Read
                Dim propertyName As String = rd("configItem").ToString
                Dim propinfo As PropertyInfo = t.GetProperty(propertyName)
                If Not propinfo Is Nothing Then
                    Dim val As Object = rd("configvalue")

                    If val Is DBNull.Value Then
                        If (propinfo.PropertyType Is GetType(DateTime)) Then
                            propinfo.SetValue(retval, Date.MinValue.ToString("yyyy/MM/dd"), Nothing)
                        End If

                    Else

                        ' Enum properties parse the value by name or numeric text. Other types go
                        ' through Convert.ChangeType, which uses the current culture, so "42"
                        ' becomes 42 for an Integer property.
                        If propinfo.PropertyType.BaseType Is GetType([Enum]) Then

                            propinfo.SetValue(retval, Convert.ChangeType(System.[Enum].Parse(propinfo.PropertyType, val), propinfo.PropertyType), Nothing)
                        Else
                            Dim o = Convert.ChangeType(val, propinfo.PropertyType)
                            propinfo.SetValue(retval, o, Nothing)
                        End If
                    End If
                End If
            End While
            Return retval
        End Function

        ''' <summary>
        ''' The populate methods call ColExists before this because an IDataReader indexer throws
        ''' for an unknown column name. DBNull and Nothing both yield defaultValue.
        ''' </summary>
        Private Function SafeRead(Of T)(ByVal fieldname As String, ByVal Reader As IDataReader, ByVal defaultValue As T) As T
            Dim val As Object = Reader(fieldname)
            If val Is Nothing Or val Is DBNull.Value Then
                Return defaultValue
            Else
                Return CType(val, T)
            End If
        End Function
    End Class


End Namespace
