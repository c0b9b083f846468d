' Maps database rows onto new objects by matching each public property name to a column of the
' same name through reflection. For an IDataReader, ReadSchema first records the column names, and
' PopulateEntity then sets only properties listed there. CreateEntityList and CreateEntity run
' ReadSchema themselves, so a direct PopulateEntity(reader) call needs ReadSchema on that reader
' first. The DataRow path skips the schema step and looks up every property's column directly.
' PopulateSerialEntity instead reads name/value rows into the properties of one object.
Imports System.Data
Imports System.Reflection 

Namespace lorvotiaLegacy.data
Public Class ORM
    ''' <summary>
    ''' Used as a set of upper-cased column names; the stored values are always empty strings.
    ''' </summary>
    Private fields As Hashtable

    Public Sub ReadSchema(ByVal DataReader As IDataReader)
        ' The set is rebuilt for each reader, so column names from an earlier query never leak
        ' into the next mapping.
        fields = New Hashtable()
        Dim schemaTable As DataTable = DataReader.GetSchemaTable()
        If schemaTable IsNot Nothing Then
            For Each row As DataRow In schemaTable.Rows
                ' Column 0 of a schema table is the column name. A duplicate name, for example
                ' from a join, is recorded only once.
                Dim colname As String = row(0).ToString.ToUpper
                If Not ColExists(colname) Then
                    fields.Add(row(0).ToString.ToUpper, "")
                End If
            Next row
        End If
    End Sub

    ''' <summary>
    ''' Both sides are upper-cased, so a property Name matches a column NAME or name.
    ''' </summary>
    Private Function ColExists(ByVal ColumnName As String) As Boolean
        Return fields.ContainsKey(ColumnName.ToUpper)
    End Function

    Public Function CreateEntityList(Of ObjectType As {New})(ByVal reader As IDataReader) As List(Of ObjectType)
        Dim entityList As New List(Of ObjectType)()
        ReadSchema(reader)
        ' An empty reader yields an empty list. The reader is consumed to its end but not closed.
        While reader.Read()
            entityList.Add(PopulateEntity(Of ObjectType)(reader))
        End While
        Return entityList
    End Function

    ''' <summary>
    ''' Every public property of ObjectType must have a same-named column in the row, because that
    ''' lookup happens outside any Try and throws for a missing column.
    ''' </summary>
    Public Function CreateEntityList(Of ObjectType As {New})(ByVal rows() As DataRow) As List(Of ObjectType)
        Dim entityList As New List(Of ObjectType)
        For Each row As DataRow In rows
            entityList.Add(PopulateEntity(Of ObjectType)(row))
        Next
        Return entityList
    End Function


    Private Function CreateEntityList(Of ListType As {New}, ObjectType As {New})(ByVal reader As IDataReader) As ListType
        ' ListType must implement IList, otherwise this conversion fails at run time.
        Dim entityList As IList = New ListType()
        ReadSchema(reader)
        While reader.Read()
            entityList.Add(PopulateEntity(Of ObjectType)(reader))
        End While
        Return CType(entityList, ListType)
    End Function

    Public Function CreateEntity(Of ObjectType As {New})(ByVal rd As IDataReader) As ObjectType
        ' Only the first row is read. With no rows, the result is the type's default value, which
        ' is Nothing for classes.
        Dim bfound As Boolean = rd.Read()
        Dim entity As ObjectType

        If bfound Then
            ReadSchema(rd)
            entity = PopulateEntity(Of ObjectType)(rd)
        End If
        Return entity
    End Function

    ''' <summary>
    ''' Variant that re-throws any assignment failure with the property name appended, and writes
    ''' DateTime values into string properties with the pattern yyyy/MM/dd, where / is the current
    ''' culture's date separator.
    ''' </summary>
    Private Function PopulateEntity1(Of ObjectType As {New})(ByVal rd As IDataReader) As ObjectType
        Dim entity As New ObjectType
        Dim props As PropertyInfo() = GetType(ObjectType).GetProperties

        For Each p As PropertyInfo In props
            If ColExists(p.Name) Then
                Dim value As Object = SafeRead(Of Object)(p.Name, rd, Nothing)
                If Not value Is Nothing Then
                    Try
                        If value.GetType = GetType(DateTime) And p.PropertyType = GetType(String) Then
                            Dim dt As Date = CDate(value)
                            p.SetValue(entity, dt.ToString("yyyy/MM/dd"), Nothing)
                        Else
                            p.SetValue(entity, value, Nothing)
                        End If
                    Catch ex As Exception
                        Throw New Exception(ex.Message & " " & p.Name)
                    End Try
                End If
            End If
        Next
        Return entity

    End Function

    Public Function PopulateEntity(Of ObjectType As {New})(ByVal row As DataRow) As ObjectType
        Dim entity As New ObjectType
        Dim props As PropertyInfo() = GetType(ObjectType).GetProperties
        For Each p As PropertyInfo In props
            ' A NULL column arrives as DBNull, not Nothing, so it goes on to SetValue. The type
            ' mismatch there is caught and swallowed, and the property keeps its default.
            Dim value As Object = row(p.Name)
            If Not value Is Nothing Then
                If value Is Nothing Then
                    If p.PropertyType = GetType(Date) Then

                    End If
                Else
                    ' SetValue does not convert types, so for example a Int64 column mapped to an
                    ' Integer property throws here. The failure is ignored and that property is
                    ' left at its default.
                    Try
                        Dim tv As Type = value.GetType
                        If tv = GetType(DateTime) And p.PropertyType = GetType(String) Then
                            Dim dt As Date = CDate(value)
                            p.SetValue(entity, dt.ToString("yyyy/MM/dd"), Nothing)
                        ElseIf tv = GetType(Guid) And p.PropertyType = GetType(String) Then
                            p.SetValue(entity, value.ToString, Nothing)
                        Else
                            p.SetValue(entity, value, Nothing)
                        End If
                    Catch ex As Exception

                    End Try

                End If
            End If
        Next
        Return entity

    End Function


    Public Function PopulateEntity(Of ObjectType As {New})(ByVal rd As IDataReader) As ObjectType
        Dim entity As New ObjectType
        Dim props As PropertyInfo() = GetType(ObjectType).GetProperties
        For Each p As PropertyInfo In props
            If ColExists(p.Name) Then
                ' SafeRead turns DBNull into Nothing, so NULL columns leave the property at the
                ' value set by its constructor.
                Dim value As Object = SafeRead(Of Object)(p.Name, rd, Nothing)
                If value Is Nothing Then
                    If p.PropertyType = GetType(Date) Then

                    End If
                Else
                    Try
                        Dim tv As Type = value.GetType
                        ' Here a DateTime becomes a string through plain ToString, in the current
                        ' culture's full date-and-time form, unlike the yyyy/MM/dd form used for
                        ' DataRow input.
                        If tv = GetType(DateTime) And p.PropertyType = GetType(String) Then
                            If Not value Is Nothing Then
                                p.SetValue(entity, value.ToString, Nothing)
                            End If
                        ElseIf tv = GetType(String) And p.PropertyType = GetType(Guid) Then
                            ' A string column is parsed into a Guid property. Text that is not a
                            ' valid Guid throws, is swallowed, and leaves the property unset.
                            p.SetValue(entity, New Guid(value.ToString), Nothing)
                        ElseIf tv = GetType(Guid) And p.PropertyType = GetType(String) Then
                            p.SetValue(entity, value.ToString, Nothing)
                        ElseIf p.PropertyType = GetType(Boolean) Then
                            ' Convert.ToBoolean on text accepts only True or False. A bit column
                            ' gives "True" and works, but an integer 1 gives "1", fails, and
                            ' leaves the property False.
                            p.SetValue(entity, Convert.ToBoolean(value.ToString), Nothing)
                        Else
                            p.SetValue(entity, value, Nothing)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        Return entity

    End Function

    ''' <summary>
    ''' Reads every remaining row as a name/value pair: configItem names a property and configvalue
    ''' supplies its value. Names are matched case-sensitively, and unknown names are skipped.
    ''' Conversion errors here are not caught.
    ''' </summary>
    Private Function PopulateSerialEntity(Of ObjectType As {New})(ByVal rd As IDataReader) As ObjectType
        Dim entity As New ObjectType
        Dim theType As Type = entity.GetType
        While rd.Read()
            Dim configitem As String = rd("configItem").ToString
            Dim pgetInfo As Reflection.PropertyInfo = theType.GetProperty(configitem)
            If Not pgetInfo Is Nothing Then
                Dim value As Object = rd("configvalue")
                ' A NULL sets only Date properties, to DateTime.MinValue. Properties of any other
                ' type keep their previous value.
                If value Is DBNull.Value Then
                    If pgetInfo.PropertyType = GetType(Date) Then
                        pgetInfo.SetValue(entity, DateTime.MinValue, Nothing)
                    End If
                Else
                    If pgetInfo.PropertyType.BaseType Is GetType([Enum]) Then
                        ' Enum.Parse accepts either a member name or its numeric text, so a stored
                        ' "2" or a stored member name both become the enum value.
                        pgetInfo.SetValue(entity, Convert.ChangeType([Enum].Parse(pgetInfo.PropertyType, value), pgetInfo.PropertyType), Nothing)
                    Else
                        ' ChangeType converts between primitive types, so the text "42" becomes
                        ' the Integer 42 for an Integer property.
                        pgetInfo.SetValue(entity, Convert.ChangeType(value, pgetInfo.PropertyType), Nothing)
                    End If
                End If
            End If
        End While
        Return entity
    End Function

    Private Function SafeRead(Of T)(ByVal fieldname As String, ByVal Reader As IDataReader, ByVal defaultValue As T) As T
        ' Looking up a column name the reader lacks throws, which is why callers check ColExists
        ' before calling this.
        Dim tmp As Object = Reader(fieldname)
        If tmp Is Nothing Or tmp Is DBNull.Value Then
            Return defaultValue
        Else
            Return CType(tmp, T)
        End If
    End Function

End Class
End Namespace
