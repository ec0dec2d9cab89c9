' Declares an empty abstract generic base class implementing the domain's IDALBase(Of T).
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Linq.Dynamic

Namespace DataAccess
    ''' <summary>
    ''' MustInherit, so only derived classes can be instantiated.
    ''' </summary>
    Public MustInherit Class SQLDALBase(Of T)
        Implements DomainModel.IDALBase(Of T)
    End Class
End Namespace
