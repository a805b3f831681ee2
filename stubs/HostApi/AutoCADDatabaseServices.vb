' Plain stand-in for the host CAD program's managed API, not the program itself: a database that
' holds the objects the host created and hands them back by id, and the units of the drawing.
Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Names an object held by a Database. The default value names none.
    ''' </summary>
    Public Structure ObjectId
        Friend ReadOnly Handle As Integer

        Friend Sub New(handle As Integer)
            Me.Handle = handle
        End Sub
    End Structure

    Public Enum OpenMode
        ForRead
    End Enum

    Public Enum DrawingUnits
        Meters
        Feet
    End Enum

    Public Class DBObject
        Public Shared Operator =(first As DBObject, second As DBObject) As Boolean
            Return first Is second
        End Operator

        Public Shared Operator <>(first As DBObject, second As DBObject) As Boolean
            Return first IsNot second
        End Operator
    End Class

    Public NotInheritable Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database = New Database()
    End Class

    Public Class Database
        Private ReadOnly objects As New List(Of DBObject)

        Public Sub New()
            TransactionManager = New TransactionManager(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public Property Units As DrawingUnits = DrawingUnits.Meters

        ''' <summary>
        ''' Host side: stores an object and returns the id that names it.
        ''' </summary>
        Public Function Add(obj As DBObject) As ObjectId
            objects.Add(obj)
            Return New ObjectId(objects.Count)
        End Function

        Friend Function Find(id As ObjectId) As DBObject
            If id.Handle < 1 OrElse id.Handle > objects.Count Then
                Throw New ArgumentException("The database holds no object with this id.")
            End If
            Return objects(id.Handle - 1)
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly database As Database

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return database.Find(id)
        End Function
    End Class

End Namespace
