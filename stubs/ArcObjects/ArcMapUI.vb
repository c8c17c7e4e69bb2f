' Stand-in for ArcMap itself (ESRI.ArcGIS.Framework and ESRI.ArcGIS.ArcMapUI): an application
' holding one document, the document's map, its datasets, its table of contents and its events.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As Object
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        ReadOnly Property FocusMap As IMap
        ReadOnly Property CurrentContentsView As IContentsView
    End Interface

    Public Interface IDocumentDatasets
        ReadOnly Property Datasets As IEnumDataset
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
        Event CloseDocument()
    End Interface

    Public Interface IContentsView
        ReadOnly Property SelectedItem As Object
    End Interface

    Public Class MxApplication
        Implements Framework.IApplication

        Public ReadOnly Property Document As Object = New MxDocument() Implements Framework.IApplication.Document
    End Class

    Public Class MxDocument
        Implements IMxDocument, IDocumentDatasets, IDocumentEvents_Event

        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument
        Public Event CloseDocument() Implements IDocumentEvents_Event.CloseDocument

        Public ReadOnly Property FocusMap As IMap = New Map() Implements IMxDocument.FocusMap
        Public ReadOnly Property CurrentContentsView As IContentsView = New ContentsView() Implements IMxDocument.CurrentContentsView

        ''' <summary>The datasets of the map's feature layers.</summary>
        Public ReadOnly Property Datasets As IEnumDataset Implements IDocumentDatasets.Datasets
            Get
                ' Only the feature layers' classes are gathered here, while ArcMap's document
                ' datasets also include other layers' datasets and standalone tables.
                Dim found As New List(Of IDataset)
                For i As Integer = 0 To FocusMap.LayerCount - 1
                    Dim layer As IFeatureLayer = TryCast(FocusMap.Layer(i), IFeatureLayer)
                    If layer IsNot Nothing Then found.Add(layer.FeatureClass)
                Next
                Return New ItemList(found)
            End Get
        End Property

        ''' <summary>
        ''' Only raises the event here; ArcMap raises OpenDocument once it has loaded a map document
        ''' file, and this stub reads no file.
        ''' </summary>
        Public Sub Open()
            RaiseEvent OpenDocument()
        End Sub

        Public Sub [New]()
            RaiseEvent NewDocument()
        End Sub

        Public Sub Close()
            RaiseEvent CloseDocument()
        End Sub
    End Class

    ''' <summary>
    ''' The table of contents: DBNull.Value with nothing selected, the item when one is, a set
    ''' of them when several are.
    ''' </summary>
    Public Class ContentsView
        Implements IContentsView

        Public ReadOnly Selection As New List(Of Object)

        Public ReadOnly Property SelectedItem As Object Implements IContentsView.SelectedItem
            Get
                Select Case Selection.Count
                    Case 0 : Return DBNull.Value
                    Case 1 : Return Selection(0)
                    Case Else : Return New ItemList(Selection.ToArray())
                End Select
            End Get
        End Property
    End Class

End Namespace
