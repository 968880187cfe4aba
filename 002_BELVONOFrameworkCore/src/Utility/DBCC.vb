' Runs DBCC CHECKDB on one database through the DBCommand pipeline, optionally with one repair
' mode. The generated batch first puts the database into emergency and single-user mode. It then
' runs the check with table results, so each finding arrives as a row that DBCommand.Execute
' collects, and finally returns the database to online and multi-user mode.
Imports System.Collections

Namespace Utility
    Public Class DBCC
        Inherits DBCommand

        Private mcatalog As Catalog
        Public Property Catalog() As Catalog
            Get
                Return mcatalog
            End Get
            Set(ByVal value As Catalog)
                mcatalog = value
            End Set
        End Property

        ''' <summary>
        ''' The catalog to check and the catalog whose connection runs the batch are separate.
        ''' Execute validates BrokenRules first, so setting both repair flags throws before any SQL
        ''' is sent.
        ''' </summary>
        Public Overloads Shared Sub Exec(connectTo As Catalog, runAgainst As Catalog, Optional repairAllowDataLoss As Boolean = False, Optional repairBuild As Boolean = False)
            Dim c As New DBCC()
            c.RepairAllowDataLoss = repairAllowDataLoss
            c.RepairBuild = repairBuild
            c.Catalog = runAgainst
            c.Execute(connectTo)
        End Sub

        Public Overrides ReadOnly Property SQL As String
            Get
                Dim str As String = ""
                Dim quoted As String = QuoteName(Me.Catalog.Name)
                str += "alter database " + quoted & " set emergency" & vbCrLf
                ' Rollback immediate disconnects other sessions and rolls back their open
                ' transactions, so single-user mode can be taken without waiting.
                str += "alter database " & quoted & " set single_user with rollback immediate" + vbCrLf
                ' CHECKDB receives the name as a string literal, so single quotes are doubled
                ' here; the ALTER statements use the bracketed form from QuoteName.
                str += "dbcc checkdb('" & Replace(Me.Catalog.Name, "'", "''") & "'"
                str += If(Me.Arguments.Length > 0, ", ", "") & Me.Arguments & ") with tableresults" + vbCrLf
                str += "alter database " & quoted & " set online" & vbCrLf
                str += "alter database " & quoted & " set multi_user"
                Return str
            End Get
        End Property

        ''' <summary>
        ''' Doubles closing brackets, so a]b becomes [a]]b].
        ''' </summary>
        Private Shared Function QuoteName(name As String) As String
            Return "[" + Replace(name, "]", "]]") + "]"
        End Function

        Private mrepairBuild As Boolean

        Public Property RepairBuild() As Boolean
            Get
                Return mrepairBuild
            End Get
            Set(ByVal value As Boolean)
                mrepairBuild = value
            End Set
        End Property
        Private mrepairAllowDataLoss As Boolean

        Public Property RepairAllowDataLoss() As Boolean
            Get
                Return mrepairAllowDataLoss
            End Get
            Set(ByVal value As Boolean)
                mrepairAllowDataLoss = value
            End Set
        End Property

        ''' <summary>
        ''' RepairBuild wins if both flags are set, although BrokenRules stops that case from
        ''' executing.
        ''' </summary>
        Public ReadOnly Property Arguments As String
            Get
                If Me.RepairBuild Then
                    Return "REPAIR_REBUILD"
                ElseIf Me.RepairAllowDataLoss Then
                    Return "REPAIR_ALLOW_DATA_LOSS"
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property BrokenRules() As System.Collections.ArrayList
            Get
                Dim al As New ArrayList()
                If Me.Catalog Is Nothing Then al.Add("No catalog/database was provided")
                If Me.RepairBuild And Me.RepairAllowDataLoss Then al.Add("RepairBuild and RepairAllowDataLoss can't both be true")
                Return al
            End Get
        End Property
    End Class
End Namespace
