Namespace Utility

''' <summary>
''' Collection of Table objects sharing one catalog; tables added by name are bound to that catalog.
''' </summary>
Public Class Tables : Inherits UtilityCollectionBase

	Private mCatalog As Catalog

	Public Sub New(ByVal cat As Catalog)
		mCatalog = cat
	End Sub

	Public Function Add(ByVal tbl As Table) As Table
		Return Add(tbl, False)
	End Function

	''' <summary>
	''' With create set, the CREATE_TABLE script runs on the catalog as sa first, so if it throws,
	''' the table is not added to the list.
	''' </summary>
	Public Function Add(ByVal tbl As Table, ByVal create As Boolean) As Table
		If create Then Catalog.ExecuteNonQuery(tbl.CREATE_TABLE, UserType.sa, True)
		MyBase.List.Add(tbl)
		Return tbl
	End Function

	Public Function Add(ByVal name As String) As Table
		Dim result As New Table(name, Catalog)
		MyBase.List.Add(result)
		Return result
	End Function

	''' <summary>
	''' Case-insensitive lookup that lowercases both names; returns the first match or Nothing.
	''' </summary>
	Public Overloads ReadOnly Property Item(ByVal name As String) As Table
		Get
			Dim t As Table
			For Each t In Me
				If t.Name.ToLower = name.ToLower Then
					Return t
				End If
			Next
			Return Nothing
		End Get
	End Property

	Public Property Catalog() As Catalog
		Get
			Return mCatalog
		End Get
		Set(ByVal Value As Catalog)
			Me.mCatalog = Value
		End Set
	End Property

End Class

Public Class Table

	Private mName As String
	Private mCatalog As Catalog
	Private mcolumns As Columns = Nothing

	Public Sub New(ByVal name As String)
		mName = name
	End Sub

	Public Sub New(ByVal name As String, ByVal cat As Catalog)
		Me.New(name)
		Me.mCatalog = cat
	End Sub

	Public Property Name() As String
		Get
			Return mName
		End Get
		Set(ByVal Value As String)
			mName = Value
		End Set
	End Property

	Public Property Catalog() As Catalog
		Get
			Return mCatalog
		End Get
		Set(ByVal Value As Catalog)
			mCatalog = Value
		End Set
	End Property

	Public Property Columns() As Columns
		Get
			' Created on first access and bound to this table, so columns added through it carry
			' the table needed for default-constraint names.
			If mcolumns Is Nothing Then mcolumns = New Columns(Me)
			Return mcolumns
		End Get
		Set(ByVal Value As Columns)
			mcolumns = Value
		End Set
	End Property

	''' <summary>
	''' Builds the create script. For table "Order Items" with a key column Id int not null and Note
	''' varchar of Size 0, it yields "create table [Order Items](", "Id int not null,", "Note
	''' varchar(max),", then "constraint [PK_Order Items] primary key clustered(" with "Id asc", the
	''' with options and a closing ") on [primary]".
	''' </summary>
	Public ReadOnly Property CREATE_TABLE() As String
		Get
			Dim sql As String = _
				"create table " + Name.SqlIdentifier() + "(" + vbNewLine
			' Generates table field declarations
			Dim col As Column
			Dim ix As Int32
			For Each col In Columns
				sql += vbTab + col.ToString + "," + vbNewLine
			Next
			' Primary keys constraint declaration
			Dim cols As Columns = Columns.PrimaryKeys
			' The key constraint appears only when some column has IsPrimaryKey set. It is named
			' PK_ plus the table name, bracketed when that contains a space.
			If cols.Count > 0 Then
				Dim pkcon As String = "PK_" + Name
				sql += vbTab + "constraint " + pkcon.SqlIdentifier() + " primary key clustered(" + vbNewLine
				For ix = 0 To cols.Count - 1
					col = cols.Item(ix)
					sql += vbTab + vbTab + col.Name.SqlIdentifier() + " asc"
					' A comma follows each key column except the last, because ix + 1 reaches
					' Count only on the last one.
					If ix + 1 < cols.Count Then sql += ","
					sql += vbNewLine
				Next
				sql += vbTab + ") with (pad_index  = off," + vbNewLine
				sql += vbTab + vbTab + "statistics_norecompute  = off," + vbNewLine
				sql += vbTab + vbTab + "ignore_dup_key = off," + vbNewLine
				sql += vbTab + vbTab + "allow_row_locks  = on," + vbNewLine
				sql += vbTab + vbTab + "allow_page_locks  = on) on [primary]" + vbNewLine
			End If
			sql += ") on [primary]"
			Return sql
		End Get
	End Property

End Class

''' <summary>
''' Ordered collection of Column objects; its Table is passed into each column that the name-based
''' Add overloads create.
''' </summary>
Public Class Columns : Inherits UtilityCollectionBase

	Private mtable As Table

	Public Sub New()
	End Sub

	Public Sub New(ByVal tbl As Table)
		Me.Table = tbl
	End Sub


	''' <summary>
	''' Returns a new Columns with no Table, holding the IsPrimaryKey columns in their original
	''' order; the Column objects themselves are shared.
	''' </summary>
	Public ReadOnly Property PrimaryKeys() As Columns
		Get
			Dim cols As New Columns
			Dim c As Column
			For Each c In Me
				If c.IsPrimaryKey Then cols.Add(c)
			Next
			Return cols
		End Get
	End Property

	Default Public Property Item(ByVal ix As Integer) As Column
		Get
			Return CType(Me.List(ix), Column)
		End Get
		Set(ByVal Value As Column)
			Me.List(ix) = Value
		End Set
	End Property

	Public Property Table() As Table
		Get
			Return mtable
		End Get
		Set(ByVal Value As Table)
			mtable = Value
		End Set
	End Property

	Public Function Add(ByVal col As Column) As Column
		Me.List.Add(col)
		Return col
	End Function

	''' <summary>
	''' The column gets this collection's Table; a Columns made with New() passes Nothing, which
	''' ToString cannot handle once the column has a default.
	''' </summary>
	Public Function Add(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean) As Column
		Return Add(New Column(name, type, notNull, Table))
	End Function

	Public Function Add(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal default_ As String) As Column
		Return Add(New Column(name, type, NotNull, default_, Table))
	End Function

	Public Function Add(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal size As Int32) As Column
		Return Add(New Column(name, type, notNull, size, Table))
	End Function

	Public Function Add(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal size As Int32, ByVal default_ As String) As Column
		Dim result As New Column(Name, type, notNull, size, default_, Table)
		Me.List.Add(result)
		Return result
	End Function

End Class

Public Class Column

	''' <summary>
	''' A Size equal to MAX renders as "max" instead of a number, giving for example varchar(max).
	''' </summary>
	Public Const MAX As Integer = 0

	Private misPrimaryKey As Boolean
	Private mname As String
	Private mtype As String = Nothing
	Private mnotNull As Boolean
	''' <summary>
	''' Nothing means the type is written without a length clause.
	''' </summary>
	Private msize As System.Nullable(Of Int32) = Nothing
	Private mdefault_ As String
	''' <summary>
	''' True until Default_ is assigned, so a default of Nothing or empty text still counts as set.
	''' Reading Default_ while this is True throws.
	''' </summary>
	Private mnoDefault As Boolean = True
	Private mtable As Table

	Public Sub New(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal tbl As Table)
		mname = name : mtype = type : mnotNull = NotNull
		mnoDefault = True
		Me.Table = tbl
	End Sub

	Public Sub New(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal size As Int32, ByVal tbl As Table)
		Me.New(name, type, NotNull, tbl)
		msize = size
	End Sub

	Public Sub New(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal default_ As String, ByVal tbl As Table)
		Me.New(name, type, NotNull, tbl)
		Me.Default_ = default_
	End Sub

	Public Sub New(ByVal name As String, ByVal type As String, ByVal NotNull As Boolean, ByVal size As Int32, ByVal default_ As String, ByVal tbl As Table)
		Me.New(name, type, NotNull, size, tbl)
		Me.Default_ = default_
	End Sub

	Public Property IsPrimaryKey() As Boolean
		Get
			Return misPrimaryKey
		End Get
		Set(ByVal Value As Boolean)
			misPrimaryKey = Value
		End Set
	End Property

	Public Property Name() As String
		Get
			Return mname
		End Get
		Set(ByVal Value As String)
			mname = Value
		End Set
	End Property

	Public Property Type() As String
		Get
			Return mtype
		End Get
		Set(ByVal Value As String)
			mtype = Value
		End Set
	End Property

	Public Property NotNull() As Boolean
		Get
			Return mnotNull
		End Get
		Set(ByVal Value As Boolean)
			mnotNull = Value
		End Set
	End Property

	Public Property Size() As System.Nullable(Of Int32)
		Get
			Return msize
		End Get
		Set(ByVal Value As System.Nullable(Of Int32))
			msize = Value
		End Set
	End Property

	Public Property Default_() As String
		Get
			If NoDefault Then Throw New Exception("No default has been set.")
			Return mdefault_
		End Get
		Set(ByVal Value As String)
			mdefault_ = Value
			NoDefault = False
		End Set
	End Property

	''' <summary>
	''' Setting this back to True hides a stored default from ToString and makes Default_ throw
	''' again, without clearing the value.
	''' </summary>
	Public Property NoDefault() As Boolean
		Get
			Return mnoDefault
		End Get
		Set(ByVal Value As Boolean)
			mnoDefault = Value
		End Set
	End Property

	Public Property Table() As Table
		Get
			Return mtable
		End Get
		Set(ByVal Value As Table)
			mtable = Value
		End Set
	End Property

	''' <summary>
	''' Renders one column line for CREATE_TABLE. Name "Unit Price", Type "decimal", Size Nothing,
	''' NotNull True and Default_ "0" on table "Order Items" give "[Unit Price] decimal not null
	''' constraint [DF_Order Items_Unit Price] default (0)".
	''' </summary>
	Public Overrides Function ToString() As String
		Dim sql As String = Name.SqlIdentifier()
		Dim dfcon As String
		' Type also goes through SqlIdentifier, so a type name containing a space is bracketed.
		sql &= " " & Me.Type.SqlIdentifier()
		If Not Size Is Nothing Then
			' IIf evaluates both branches before choosing. Size 50 gives "(50)" and Size 0 gives
			' "(max)".
			sql = sql + "(" + CType(IIf(Size = MAX, "max", Size), String) + ")"
		End If
		If NotNull Then sql &= " not null"
		If Not NoDefault Then
			' The constraint name uses the owning table's name, so Table must be set whenever a
			' default is present.
			dfcon = ("DF_" + Me.Table.Name + "_" + Name).SqlIdentifier()
			sql = sql + " constraint " + dfcon + " default (" + Default_ + ")"
		End If
		Return sql
	End Function

End Class

Public Class Views : Inherits UtilityCollectionBase

	Private mcat As Catalog

	Public Sub New(ByVal cat As Catalog)
		mcat = cat
	End Sub

	Public Property Catalog() As Catalog
		Get
			Return mcat
		End Get
		Set(ByVal Value As Catalog)
			mcat = Value
		End Set
	End Property

	Public Function Add(ByVal name As String) As View
		Dim result As New View(name, Catalog)
		MyBase.List.Add(result)
		Return result
	End Function

	''' <summary>
	''' Unlike Tables.Item, this lookup uses CiEq, a current-culture case-insensitive match, and
	''' returns Nothing when no view matches.
	''' </summary>
	Public Overloads ReadOnly Property Item(ByVal name As String) As View
		Get
			For Each v As View In Me
				If v.Name.CiEq(name) Then Return v
			Next
			Return Nothing
		End Get
	End Property

End Class

Public Class View

	Private mname As String
	Private mcatalog As Catalog
	Private msql As String = Nothing

	Public Sub New(ByVal name As String, ByVal cat As Catalog)
		mname = name : Me.Catalog = cat
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return mname
		End Get
	End Property

	Public Property Catalog() As Catalog
		Get
			Return mcatalog
		End Get
		Set(ByVal Value As Catalog)
			mcatalog = Value
		End Set
	End Property

	Public Property Sql() As String
		Get
			Return msql
		End Get
		Set(ByVal Value As String)
			msql = Value
		End Set
	End Property

	''' <summary>
	''' Runs the drop script and then the create script as one text as sa. The go lines keep create
	''' view first in its own batch, as SQL Server requires.
	''' </summary>
	Public Sub Recreate()
		Dim ddl As New System.Text.StringBuilder
		ddl.AppendLine(DropDDL)
		ddl.AppendLine(CreateDDL)
		Catalog.ExecuteNonQuery(ddl.ToString, UserType.sa, True)
	End Sub

	Public ReadOnly Property DropDDL() As String
		Get
			Dim result As New Text.StringBuilder
			Dim vName As String = Name.SqlIdentifier

			' object_id receives the bracketed name, such as 'dbo.[My View]', so names with spaces
			' resolve; the drop runs only when the view exists.
			result.AppendLine("if exists (select * from sys.views where object_id = object_id('dbo." + vName + "'))")
			result.AppendLine("  drop view dbo." + vName)
			result.AppendLine("go")

			Return result.ToString()
		End Get
	End Property

	Public ReadOnly Property CreateDDL() As String
		Get
			Dim result As New Text.StringBuilder

			Dim vName As String = Name.SqlIdentifier
			result.AppendLine("create view " + vName)
			result.AppendLine("as")
			' Sql holds the view body that follows "as"; if it was never set, AppendLine adds only
			' a line break.
			result.AppendLine(Sql)
			' No trailing line break here, since Recreate's AppendLine supplies one.
			result.Append("go")

			Return result.ToString
		End Get
	End Property

End Class

End Namespace
