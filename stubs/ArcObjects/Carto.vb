' Stand-in for ArcObjects' Carto library: a map of layers, feature layers on the feature classes
' of a geodatabase, and a layer that holds no vector data.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        ReadOnly Property Name As String
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        ReadOnly Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Class Map
        Implements IMap

        Private ReadOnly Layers As New List(Of ILayer)

        Public Sub AddLayer(ByVal layer As ILayer)
            Layers.Add(layer)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return Layers(index)
            End Get
        End Property
    End Class

    ''' <summary>A layer named after its feature class, valid while the class's table exists.</summary>
    Public Class FeatureLayer
        Implements IFeatureLayer

        Private ReadOnly Table As PostgreSqlFeatureClass

        Public Sub New(ByVal featureClass As PostgreSqlFeatureClass)
            Table = featureClass
        End Sub

        Public ReadOnly Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return Table
            End Get
        End Property

        Public ReadOnly Property Name As String Implements ILayer.Name
            Get
                Return Table.Name
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return Table.Exists
            End Get
        End Property
    End Class

    ''' <summary>A layer of pictures: no feature class, no vector data.</summary>
    Public Class RasterLayer
        Implements ILayer

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements ILayer.Name

        Public ReadOnly Property Valid As Boolean = True Implements ILayer.Valid
    End Class

End Namespace
