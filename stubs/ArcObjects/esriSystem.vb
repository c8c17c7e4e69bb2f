' Stand-in for ArcObjects' esriSystem library: the set that ArcMap's table of contents hands out
' when several items are selected, read one item at a time like the enumerations and cursors.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.esriSystem

    Public Interface ISet
        ReadOnly Property Count As Integer
        Sub Reset()
        Function [Next]() As Object
    End Interface

    ''' <summary>
    ''' A list read from its start one item at a time, Nothing after the last: a set, a dataset
    ''' enumeration or a cursor.
    ''' </summary>
    Public Class ItemList
        Implements ISet, IEnumDataset, ICursor, IFeatureCursor

        Private ReadOnly Items As System.Collections.IList
        Private Position As Integer

        Public Sub New(ByVal items As System.Collections.IList)
            Me.Items = items
        End Sub

        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Return Items.Count
            End Get
        End Property

        Public Sub Reset() Implements ISet.Reset, IEnumDataset.Reset
            Position = 0
        End Sub

        Public Function [Next]() As Object Implements ISet.Next
            Position += 1
            Return If(Position <= Items.Count, Items(Position - 1), Nothing)
        End Function

        Private Function NextDataset() As IDataset Implements IEnumDataset.Next
            Return [Next]()
        End Function

        Private Function NextRow() As IRow Implements ICursor.NextRow
            Return [Next]()
        End Function

        Private Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return [Next]()
        End Function
    End Class

End Namespace
