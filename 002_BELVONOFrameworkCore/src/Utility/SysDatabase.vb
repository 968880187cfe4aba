Imports System.Data.SqlClient

Namespace Utility

Public Class SysDatabase

	Private mcatalog As Catalog
	Private mrecoveryModel As Integer
	Private muserAccessDesc As String
	Private mstateDesc As String

	''' <summary>
	''' Loads the catalog's row from sys.databases through its Master connection as sa. A database
	''' named cat.Name must exist, or reading the columns throws. CloseReader runs in Finally
	''' whether the query and reads succeed or fail.
	''' </summary>
	Public Sub New(ByVal cat As Catalog)
		Dim strsql As String = "select * from sys.databases where name = @name"
		Dim rdr As SqlDataReader

		Me.mcatalog = cat
		Try
			rdr = cat.Master.ExecuteReader(strsql, UserType.sa, New SqlParameter("@name", cat.Name))
			rdr.Read()

			Me.muserAccessDesc = CType(rdr.Item("user_access_desc"), String)
			Me.mstateDesc = CType(rdr.Item("state_desc"), String)
			Me.mrecoveryModel = CType(rdr.Item("recovery_model"), Integer)

		Finally
			cat.CloseReader()
		End Try

	End Sub

	Public Property Catalog() As Catalog
		Get
			Return mcatalog
		End Get
		Set(ByVal Value As Catalog)
			mcatalog = Value
		End Set
	End Property

	''' <summary>
	''' Held as the raw recovery_model integer and cast to the RecoveryModel enum on read. Setting
	''' it changes only this object, not the database.
	''' </summary>
	Public Property RecoveryModel() As RecoveryModel
		Get
			Return CType(mrecoveryModel, RecoveryModel)
		End Get
		Set(ByVal Value As RecoveryModel)
			mrecoveryModel = Value
		End Set
	End Property

	Public ReadOnly Property UserAccessDesc() As String
		Get
			Return muserAccessDesc
		End Get
	End Property

	Public ReadOnly Property StateDesc() As String
		Get
			Return mstateDesc
		End Get
	End Property

End Class

End Namespace
