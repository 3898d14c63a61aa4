' Helpers for working with ADO.NET DataTables and DataSets: overloads that add typed columns,
' lookup and upsert of a single string value keyed by one column, conversion of DBNull to
' defaults, and loading or saving a DataSet as XML from a file or a string. Each Boolean function
' reports failure by returning False and putting the message in ErrMsg rather than throwing.
' Option Compare Text makes the Like pattern test in the first overload case-insensitive.
Option Compare Text

Module modData

  ''' <summary>
  ''' Takes the column type from the runtime type of DefaultValue, and is the only overload with a
  ''' Caption parameter. A Nothing default throws on GetType, so the function returns False.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String, Caption As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Object,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = DefaultValue.GetType
      dc.ColumnName = Name
      dc.Caption = Caption
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique

      ' Like converts DefaultValue to a string and matches a literal "<auto|", any text, then ">".
      ' A matching string makes an auto-increment column. Setting AutoIncrement on the
      ' String-typed column makes ADO.NET coerce its DataType to Int32.
      If DefaultValue Like "<auto|*>" Then
        dc.AutoIncrement = True
        ' Example "<auto|100>": removing "<auto|" leaves "100>", and ">|" does not occur in it.
        ' Val reads leading digits and stops at ">", so the seed is 100.
        Dim strSeed = CStr(DefaultValue)
        strSeed = Replace(strSeed, "<auto|", "")
        strSeed = Replace(strSeed, ">|", "")
        dc.AutoIncrementSeed = CLng(Val(strSeed))
      Else
        ' Only non-auto columns get a default value; auto-increment columns are filled by the
        ' table.
        dc.DefaultValue = DefaultValue
      End If

      ' Adding a column whose name already exists in the table throws, so the function returns
      ' False with the message.
      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' The overload is chosen by the compile-time type of the default argument. Caption is set equal
  ''' to Name. Unlike the Object overload, the typed overloads also pass the exception to
  ''' LogException before returning False.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Integer,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.Int32")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' Same steps as the Int32 overload, for a String column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As String,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.String")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' Same steps, for a DateTime column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Date,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.DateTime")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' Same steps, for a TimeSpan column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As TimeSpan,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.TimeSpan")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing
  End Function

  ''' <summary>
  ''' Same steps, for a Single column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Single,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.Single")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' Same steps, for a Double column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Double,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.Double")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing

  End Function

  ''' <summary>
  ''' Same steps, for a Boolean column.
  ''' </summary>
  Friend Function AddDataColumn(ByRef dt As DataTable, Name As String,
                                AllowNull As Boolean, IsUnique As Boolean, DefaultValue As Boolean,
                                Optional ByRef ErrMsg As String = "") As Boolean

    Dim dc As New DataColumn

    Try
      dc.DataType = Type.GetType("System.Boolean")
      dc.AllowDBNull = AllowNull
      dc.Unique = IsUnique
      dc.Caption = Name
      dc.ColumnName = Name
      dc.DefaultValue = DefaultValue

      dt.Columns.Add(dc)

      AddDataColumn = True
    Catch ex As Exception
      LogException(ex, False)
      ErrMsg = ex.Message
      AddDataColumn = False
    End Try

    dc = Nothing
  End Function

  ''' <summary>
  ''' Reads one column from the first row whose index column equals strIndexValue. If strDefault is
  ''' Nothing, a missing row, a DBNull value or any error returns False with a message. Otherwise
  ''' strDefault is substituted and the function returns True.
  ''' </summary>
  Friend Function GetDataSetValue(ByRef ds As DataSet, strTable As String,
                                  strIndexColumn As String, strIndexValue As String, strValueColumn As String,
                                  ByRef strValue As String, Optional strDefault As String = Nothing,
                                  Optional ByRef ErrMsg As String = "") As Boolean

    Try
      ' Single quotes are doubled so the value is a valid filter literal; for example it's becomes
      ' 'it''s'.
      Dim strFilter As String = strIndexColumn & " = '" & Replace(strIndexValue, "'", "''") & "'"
      ' A table name that is not in the DataSet yields Nothing, so Select throws and control goes
      ' to the Catch block. If several rows match, only the first is used.
      Dim drFound() As DataRow = ds.Tables(strTable).Select(strFilter)

      If drFound.Length = 0 Then
        If IsNothing(strDefault) Then
          ErrMsg = "Record not found!"
          Return False
        End If

        strValue = strDefault


      ElseIf IsDBNull(drFound(0).Item(strValueColumn)) Then
        If IsNothing(strDefault) Then
          ErrMsg = "Value is null!"
          Return False
        End If

        strValue = strDefault
      Else
        ' CStr converts non-string column values to text, for example a number to its string form.
        strValue = CStr(drFound(0).Item(strValueColumn))
      End If

      Return True

    Catch ex As Exception
      If IsNothing(strDefault) Then
        ErrMsg = "Error getting value:  " & ex.Message
        Return False
      Else
        strValue = strDefault
        Return True
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns DefaultDate for DBNull. Any other value is converted implicitly to Date, so a value
  ''' that cannot convert throws.
  ''' </summary>
  Friend Function GetDBdate(dbDate As Object, Optional DefaultDate As Date = #1/1/1900#) As Date
    If IsDBNull(dbDate) Then dbDate = DefaultDate
    Return dbDate
  End Function

  ''' <summary>
  ''' Only DBNull is replaced; Nothing is returned as it is.
  ''' </summary>
  Friend Function GetDBstring(dbString As Object, Optional DefaultString As String = "") As String
    If IsDBNull(dbString) Then dbString = DefaultString
    Return dbString

  End Function

  ''' <summary>
  ''' Replaces ds only when the file exists. A missing file throws before ds is touched, so the
  ''' caller's DataSet stays as it was. TableNames is filled in the DataSet's table order.
  ''' </summary>
  Friend Function LoadXMLdata(FileName As String, ByRef ds As DataSet,
                                     Optional ByRef TableNames() As String = Nothing,
                                     Optional ByRef ErrMsg As String = "") As Boolean

    Try

      If IO.File.Exists(FileName) Then
        ds = New DataSet
        ds.ReadXml(FileName)
      Else
        Throw New ApplicationException("XML data file """ & FileName & """ not found!")
      End If

      ' With zero tables this becomes ReDim TableNames(-1), which gives an empty array.
      ReDim TableNames(ds.Tables.Count - 1)

      For ndx As Integer = 0 To ds.Tables.Count - 1
        TableNames(ndx) = ds.Tables(ndx).TableName
      Next

      Return True

    Catch ex As Exception
      ErrMsg = ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Same as LoadXMLdata, but reads the XML text held in strData.
  ''' </summary>
  Friend Function LoadXMLstring(strData As String, ByRef ds As DataSet,
                                     Optional ByRef TableNames() As String = Nothing,
                                     Optional ByRef ErrMsg As String = "") As Boolean

    Try
      Dim sr As New IO.StringReader(strData)

      ' ds is replaced before parsing, so malformed XML returns False and leaves the caller with
      ' an empty DataSet.
      ds = New DataSet
      ds.ReadXml(sr)

      ReDim TableNames(ds.Tables.Count - 1)

      For ndx As Integer = 0 To ds.Tables.Count - 1
        TableNames(ndx) = ds.Tables(ndx).TableName
      Next

      Return True

    Catch ex As Exception
      ErrMsg = ex.Message
      Return False
    End Try

  End Function

  Friend Function SaveXMLdata(FileName As String, ByRef ds As DataSet,
                              Optional ByRef ErrMsg As String = "") As Boolean

    Try

      ' Deleting first means the new write replaces the old file rather than writing into an
      ' existing one.
      If IO.File.Exists(FileName) Then IO.File.Delete(FileName)

      ' WriteSchema stores the table schema with the data, so ReadXml in LoadXMLdata can restore
      ' column types and not just strings.
      ds.WriteXml(FileName, XmlWriteMode.WriteSchema)

      ' this is to update the modified date
      '   even when file content is unchanged!

      IO.File.SetLastWriteTime(FileName, Now)

      Return True

    Catch ex As Exception
      ErrMsg = "Error saving data to XML file """ & FileName & """:  " & ControlChars.NewLine & ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Upserts one value by key. It updates the first row whose index column matches, or adds a new
  ''' row when none does.
  ''' </summary>
  Friend Function SetDataSetValue(ByRef ds As DataSet, strTable As String,
                                  strIndexColumn As String, strIndexValue As String, strValueColumn As String,
                                  strValue As String, Optional ByRef ErrMsg As String = "") As Boolean

    Try

      Dim drFound() As DataRow = ds.Tables(strTable).Select(strIndexColumn & " = '" & Replace(strIndexValue, "'", "''") & "'")

      If drFound.Length = 0 Then
        ' A new row sets only the index and value columns; the other columns take their defaults.
        ' A column that disallows nulls and has no default makes Rows.Add throw, and the function
        ' returns False.
        Dim dr As DataRow = ds.Tables(strTable).NewRow
        dr(strIndexColumn) = strIndexValue
        dr(strValueColumn) = strValue
        ds.Tables(strTable).Rows.Add(dr)
      Else
        drFound(0).Item(strValueColumn) = strValue
      End If

      ' Commits every pending change in every table of the DataSet, not only this row. All rows
      ' are left Unchanged, so later change tracking will not see them.
      ds.AcceptChanges()

      Return True

    Catch ex As Exception
      ErrMsg = "Error setting value:  " & ex.Message
      Return False
    End Try

  End Function

End Module
