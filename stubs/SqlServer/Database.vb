' Stand-in for the childcare product's SQL Server, which can't be had here: its data, in tables
' of the stand-in's own design loaded from an XML file, and the stored procedures CDD801A calls,
' each computed from those tables. Changes last while the stand-in runs.
Imports System.Globalization

''' <summary>
''' The tables and the stored procedures. Work inside a session's transaction records how to undo
''' itself; a rollback runs those steps backwards.
''' </summary>
Public Class Database
    ''' <summary>
    ''' Each table as name:columns. A column's last character gives its type: # Integer, @ Date,
    ''' ? Boolean, $ Decimal; any other name is a String column.
    ''' </summary>
    Private Shared ReadOnly TableDefinitions As String() = {
        "ExtendedProperties:Name,Value",
        "ExtrasData:ExtraDataID#,ExtraID#,RecordType#,SchoolID#,KeyValue,Data1,Data2",
        "Regions:RegionID#,RegionName",
        "Schools:SchoolID#,RegionID#,Code,SchoolName,PostalCode",
        "TypesTable:TypeID#,GroupName,TypeDescription",
        "TrackingCategories:TrackingCategoryID#,TrackingExTID#,Description",
        "TrackingItems:TrackingItemID#,TrackingCategoryID#,Description",
        "UserDefinedFields:UserDefinedFieldID#,UserDefinedExTID#,Description,DataClass,SortOrder#,ToolTip,Active?",
        "UserDefinedValues:UserDefinedFieldID#,TargetID#,TxtValue,DatValue@,BooValue?,DecValue$",
        "ChildSchools:ChildSchoolID#,PersonID#,SchoolID#,AccountID#,AccountKey,FirstName,MiddleInit,LastName,DOB@,Gender",
        "ChildTracking:PersonID#,TrackingItemID#",
        "Payers:AccountID#,PersonID#,FirstName,MiddleInit,LastName,PostalCode",
        "TimeCards:ChildSchoolID#,PunchIn@,PunchOut@"}

    Private ReadOnly _data As New DataSet("Data")
    Private ReadOnly _procedures As Dictionary(Of String, Procedure)

    ''' <summary>
    ''' A procedure's parameters (a trailing = marks one whose default is NULL) and its body.
    ''' </summary>
    Private Class Procedure
        Public ReadOnly Parameters As String()
        Public ReadOnly Body As Func(Of Dictionary(Of String, Object), Session, IEnumerable(Of DataTable))

        Public Sub New(ByVal parameters As String, ByVal body As Func(Of Dictionary(Of String, Object), Session, IEnumerable(Of DataTable)))
            Me.Parameters = parameters.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Me.Body = body
        End Sub
    End Class

    ''' <summary>
    ''' Loads the data file: one element per row, named after its table, with the columns as
    ''' attributes.
    ''' </summary>
    Public Sub New(ByVal dataFile As String)
        For Each definition In TableDefinitions
            Dim parts = definition.Split(":"c)
            _data.Tables.Add(NewTable(parts(0), parts(1)))
        Next
        _data.ReadXml(dataFile, XmlReadMode.IgnoreSchema)
        _procedures = New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase) From {
            {"G_ExtrasData_GetInfoByExtraId", New Procedure("@ExtraID",
                Function(p, s) {Result("ExtrasData", Rows("ExtrasData", "ExtraID", p("@ExtraID")))})},
            {"G_ExtrasData_InsertRecord", New Procedure("@ExtraID,@RecordType,@SchoolID,@KeyValue,@Data1=,@Data2=", AddressOf InsertExtrasData)},
            {"G_ExtrasData_UpdateRecord", New Procedure("@ExtraDataID,@ExtraID,@RecordType,@SchoolID,@KeyValue,@Data1=,@Data2=", AddressOf UpdateExtrasData)},
            {"G_ExtrasData_DeleteRecord", New Procedure("@ExtraDataID",
                Function(p, s)
                    For Each row In Rows("ExtrasData", "ExtraDataID", p("@ExtraDataID")).ToList()
                        DeleteRow(s, row)
                    Next
                    Return New DataTable() {}
                End Function)},
            {"G_Regions_GetInfoDetailAll", New Procedure("@IncludeLogos=", Function(p, s) {Result("Regions", Rows("Regions"))})},
            {"G_Schools_GetInfoDetailAll", New Procedure("@IncludeLogos=", Function(p, s) {Result("Schools", Rows("Schools"))})},
            {"G_TypesTable_ReadByGroupNameAndTypeDescription", New Procedure("@GroupName,@TypeDescription",
                Function(p, s) {Result("TypesTable", Rows("TypesTable", "GroupName", p("@GroupName"), "TypeDescription", p("@TypeDescription")))})},
            {"G_TrackingCategories_GetInfo", New Procedure("", Function(p, s) {Result("TrackingCategories", Rows("TrackingCategories"))})},
            {"G_TrackingItems_GetInfo", New Procedure("", Function(p, s) {Result("TrackingItems", Rows("TrackingItems"))})},
            {"G_UserDefinedField_GetInfoAllSchoolsByTID", New Procedure("@UserDefinedExTID",
                Function(p, s) {Result("UserDefinedFields", Rows("UserDefinedFields", "UserDefinedExTID", p("@UserDefinedExTID")))})},
            {"G_UserDefinedField_InsertCalcSortOrder", New Procedure("@UserDefinedExTID,@Description,@DataClass,@ToolTip=,@Active", AddressOf InsertUserDefinedField)},
            {"AR_CDD810A", New Procedure("@RegionID,@Month,@Year,@TrackingID", AddressOf ReportRows)}}
    End Sub

#Region " Requests "
    ''' <summary>
    ''' Runs a stored procedure after checking its parameters as SQL Server does.
    ''' </summary>
    Public Function Execute(ByVal name As String, ByVal parameters As Dictionary(Of String, Object), ByVal session As Session) As List(Of DataTable)
        Dim procedure As Procedure = Nothing
        If Not _procedures.TryGetValue(name, procedure) Then Throw New SqlError(2812, 16, String.Format("Could not find stored procedure '{0}'.", name))
        For Each given In parameters.Keys
            If Not procedure.Parameters.Any(Function(declared) declared.TrimEnd("="c).Equals(given, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(8145, 16, String.Format("{0} is not a parameter for procedure {1}.", given, name))
            End If
        Next
        For Each declared In procedure.Parameters
            If Not parameters.ContainsKey(declared.TrimEnd("="c)) Then
                If Not declared.EndsWith("=") Then Throw New SqlError(201, 16, String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", name, declared))
                parameters(declared.TrimEnd("="c)) = DBNull.Value
            End If
        Next
        SyncLock _data
            Return procedure.Body(parameters, session).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' The value of an extended property, as fn_listextendedproperty gives it: one row or none.
    ''' </summary>
    Public Function ExtendedProperty(ByVal name As String) As DataTable
        ' Only a value column comes back; fn_listextendedproperty also returns objtype, objname
        ' and name columns.
        Dim table = NewTable("Result", "value")
        SyncLock _data
            For Each row In Rows("ExtendedProperties", "Name", name)
                table.Rows.Add(row("Value"))
            Next
        End SyncLock
        Return table
    End Function

    ''' <summary>
    ''' Undoes the session's open transaction, if any.
    ''' </summary>
    Public Sub Rollback(ByVal session As Session)
        SyncLock _data
            If session.Undo Is Nothing Then Return
            For i = session.Undo.Count - 1 To 0 Step -1
                session.Undo(i)()
            Next
            session.Undo = Nothing
        End SyncLock
    End Sub
#End Region

#Region " Procedures "
    Private Function InsertExtrasData(ByVal p As Dictionary(Of String, Object), ByVal s As Session) As IEnumerable(Of DataTable)
        NotNull(p, "ExtrasData", "INSERT", "@ExtraID", "@RecordType", "@SchoolID", "@KeyValue")
        Dim id = NextId("ExtrasData", "ExtraDataID")
        AddRow(s, "ExtrasData", id, p("@ExtraID"), p("@RecordType"), p("@SchoolID"), p("@KeyValue"), p("@Data1"), p("@Data2"))
        Return {IdResult("ExtraDataID", id)}
    End Function

    Private Function UpdateExtrasData(ByVal p As Dictionary(Of String, Object), ByVal s As Session) As IEnumerable(Of DataTable)
        NotNull(p, "ExtrasData", "UPDATE", "@ExtraID", "@RecordType", "@SchoolID", "@KeyValue")
        For Each row In Rows("ExtrasData", "ExtraDataID", p("@ExtraDataID")).ToList()
            Dim old = row.ItemArray
            row.ItemArray = {row("ExtraDataID"), p("@ExtraID"), p("@RecordType"), p("@SchoolID"), p("@KeyValue"), p("@Data1"), p("@Data2")}
            ' The new values are visible to every session at once, before any commit; under SQL
            ' Server's default READ COMMITTED level other sessions would wait for, not read, rows
            ' changed by an uncommitted transaction.
            If s.Undo IsNot Nothing Then s.Undo.Add(Sub() row.ItemArray = old)
        Next
        Return New DataTable() {}
    End Function

    ''' <summary>
    ''' Adds a field with the next SortOrder of its type and returns its new ID. A Description
    ''' already in the type breaks the unique key (2627).
    ''' </summary>
    Private Function InsertUserDefinedField(ByVal p As Dictionary(Of String, Object), ByVal s As Session) As IEnumerable(Of DataTable)
        NotNull(p, "UserDefinedFields", "INSERT", "@UserDefinedExTID", "@Description", "@DataClass", "@Active")
        Dim typeId = p("@UserDefinedExTID")
        If Rows("UserDefinedFields", "UserDefinedExTID", typeId, "Description", p("@Description")).Any() Then
            Throw New SqlError(2627, 14, String.Format("Violation of UNIQUE KEY constraint 'UQ_UserDefinedFields_Description'. Cannot insert duplicate key in object 'dbo.UserDefinedFields'. The duplicate key value is ({0}, {1}).", typeId, p("@Description")))
        End If
        Dim sortOrder = Rows("UserDefinedFields", "UserDefinedExTID", typeId).Select(Function(row) CInt(row("SortOrder"))).DefaultIfEmpty(0).Max() + 1
        Dim id = NextId("UserDefinedFields", "UserDefinedFieldID")
        AddRow(s, "UserDefinedFields", id, typeId, p("@Description"), p("@DataClass"), sortOrder, p("@ToolTip"), p("@Active"))
        Return {IdResult("UserDefinedFieldID", id)}
    End Function

    ''' <summary>
    ''' The month's report rows for a region, in five result sets: the children at its schools
    ''' with a time card punched in that month (and, unless @TrackingID is -1, a tracking item of
    ''' that category), their time cards, their payers, and the child and account field values.
    ''' </summary>
    Private Function ReportRows(ByVal p As Dictionary(Of String, Object), ByVal s As Session) As IEnumerable(Of DataTable)
        Dim monthStart As New Date(CInt(p("@Year")), CInt(p("@Month")), 1)
        Dim cards = Rows("TimeCards").Where(Function(card) CDate(card("PunchIn")) >= monthStart AndAlso CDate(card("PunchIn")) < monthStart.AddMonths(1)).ToList()
        Dim schools = Rows("Schools", "RegionID", p("@RegionID")).Select(Function(school) CInt(school("SchoolID"))).ToList()
        Dim tracked = Rows("TrackingItems", "TrackingCategoryID", p("@TrackingID")).SelectMany(Function(item) Rows("ChildTracking", "TrackingItemID", item("TrackingItemID"))).Select(Function(row) CInt(row("PersonID"))).ToList()
        Dim children = Rows("ChildSchools").Where(Function(child) schools.Contains(CInt(child("SchoolID"))) AndAlso
            cards.Any(Function(card) CInt(card("ChildSchoolID")) = CInt(child("ChildSchoolID"))) AndAlso
            (CInt(p("@TrackingID")) = -1 OrElse tracked.Contains(CInt(child("PersonID"))))).ToList()
        Dim childSchoolIds = children.Select(Function(child) CInt(child("ChildSchoolID"))).ToList()

        Dim timeCards = NewTable("TimeCards", "ChildSchoolID#,PunchInDate@,PunchInMinute#,PunchOutDate@,PunchOutMinute#")
        For Each card In cards.Where(Function(row) childSchoolIds.Contains(CInt(row("ChildSchoolID"))))
            Dim punchIn = CDate(card("PunchIn")), punchOut = CDate(card("PunchOut"))
            timeCards.Rows.Add(card("ChildSchoolID"), punchIn.Date, CInt(punchIn.TimeOfDay.TotalMinutes), punchOut.Date, CInt(punchOut.TimeOfDay.TotalMinutes))
        Next
        Dim payers = NewTable("Payers", "ChildSchoolID#,AccountID#,PersonID#,FirstName,MiddleInit,LastName,PostalCode")
        For Each child In children
            For Each payer In Rows("Payers", "AccountID", child("AccountID"))
                payers.Rows.Add(child("ChildSchoolID"), payer("AccountID"), payer("PersonID"), payer("FirstName"), payer("MiddleInit"), payer("LastName"), payer("PostalCode"))
            Next
        Next
        Return {Result("ChildSchools", children), timeCards, payers,
                FieldValues("Child", children.Select(Function(child) CInt(child("PersonID")))),
                FieldValues("Account", children.Select(Function(child) CInt(child("AccountID"))))}
    End Function

    ''' <summary>
    ''' The values of the UserDefinedEx fields of one type for the given targets.
    ''' </summary>
    Private Function FieldValues(ByVal typeDescription As String, ByVal targets As IEnumerable(Of Integer)) As DataTable
        Dim values = NewTable("Values", "TargetID#,Description,TxtValue,DatValue@,BooValue?,DecValue$")
        For Each type In Rows("TypesTable", "GroupName", "UserDefinedEx", "TypeDescription", typeDescription)
            For Each field In Rows("UserDefinedFields", "UserDefinedExTID", type("TypeID"))
                For Each value In Rows("UserDefinedValues", "UserDefinedFieldID", field("UserDefinedFieldID")).Where(Function(row) targets.Contains(CInt(row("TargetID"))))
                    values.Rows.Add(value("TargetID"), field("Description"), value("TxtValue"), value("DatValue"), value("BooValue"), value("DecValue"))
                Next
            Next
        Next
        Return values
    End Function
#End Region

#Region " Helpers "
    Private Shared Function NewTable(ByVal name As String, ByVal columns As String) As DataTable
        Dim table As New DataTable(name)
        For Each column In columns.Split(","c)
            Dim type = "#@?$".IndexOf(column.Last())
            Dim added = table.Columns.Add(If(type < 0, column, column.Substring(0, column.Length - 1)),
                If(type < 0, GetType(String), {GetType(Integer), GetType(Date), GetType(Boolean), GetType(Decimal)}(type)))
            added.ColumnMapping = MappingType.Attribute
        Next
        Return table
    End Function

    ''' <summary>
    ''' A table's rows whose columns equal the values given in column, value pairs; text is
    ''' compared without regard to case, as the database's collation does, and NULL equals nothing.
    ''' </summary>
    Private Function Rows(ByVal tableName As String, ByVal ParamArray filters As Object()) As IEnumerable(Of DataRow)
        ' Unlike SQL Server, which ignores trailing spaces when comparing strings with =, "abc"
        ' and "abc " do not match here.
        Return _data.Tables(tableName).Rows.Cast(Of DataRow)().Where(
            Function(row) Enumerable.Range(0, filters.Length \ 2).All(
                Function(i) row(CStr(filters(2 * i))) IsNot DBNull.Value AndAlso filters(2 * i + 1) IsNot DBNull.Value AndAlso
                    String.Equals(Convert.ToString(row(CStr(filters(2 * i))), CultureInfo.InvariantCulture), Convert.ToString(filters(2 * i + 1), CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)))
    End Function

    Private Function Result(ByVal tableName As String, ByVal rows As IEnumerable(Of DataRow)) As DataTable
        Dim table = _data.Tables(tableName).Clone()
        For Each row In rows.ToList()
            table.ImportRow(row)
        Next
        Return table
    End Function

    Private Shared Function IdResult(ByVal column As String, ByVal id As Integer) As DataTable
        Dim table = NewTable("Result", column & "#")
        table.Rows.Add(id)
        Return table
    End Function

    Private Function NextId(ByVal tableName As String, ByVal column As String) As Integer
        Return Rows(tableName).Select(Function(row) CInt(row(column))).DefaultIfEmpty(0).Max() + 1
    End Function

    Private Shared Sub NotNull(ByVal p As Dictionary(Of String, Object), ByVal tableName As String, ByVal statement As String, ByVal ParamArray names As String())
        For Each name In names
            If p(name) Is DBNull.Value Then
                Throw New SqlError(515, 16, String.Format("Cannot insert the value NULL into column '{0}', table 'Zalnevel.dbo.{1}'; column does not allow nulls. {2} fails.", name.TrimStart("@"c), tableName, statement))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The added row is visible to every session at once, before any commit; under SQL Server's
    ''' default READ COMMITTED level other sessions would wait for it until the transaction ends.
    ''' </summary>
    Private Sub AddRow(ByVal s As Session, ByVal tableName As String, ByVal ParamArray values As Object())
        Dim table = _data.Tables(tableName)
        Dim row = table.Rows.Add(values)
        If s.Undo IsNot Nothing Then s.Undo.Add(Sub() table.Rows.Remove(row))
    End Sub

    Private Sub DeleteRow(ByVal s As Session, ByVal row As DataRow)
        Dim table = row.Table
        Dim values = row.ItemArray
        table.Rows.Remove(row)
        If s.Undo IsNot Nothing Then s.Undo.Add(Sub() table.Rows.Add(values))
    End Sub
#End Region

End Class
