' Stand-in for Microsoft DAO (the Jet database engine, reached through COM on Windows).
' Only the members that ClsUpGrade calls are here. The Jet engine is not on this machine and
' there is no COM, so OpenDatabase refuses with a NotSupportedException.
Namespace dao

    Public Interface DBEngine
        Function OpenDatabase(ByVal Name As String) As Database
    End Interface

    Public Class DBEngineClass
        Implements DBEngine

        Public Function OpenDatabase(ByVal Name As String) As Database Implements DBEngine.OpenDatabase
            Throw New NotSupportedException("The Jet database engine (DAO) is not available on this machine: " & Name)
        End Function
    End Class

    Public Interface Database
        ReadOnly Property TableDefs() As TableDefs
        Sub Execute(ByVal Query As String)
        Sub Close()
    End Interface

    Public Interface TableDefs
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal Index As Object) As TableDef
    End Interface

    Public Interface TableDef
        ReadOnly Property Name() As String
    End Interface

End Namespace
