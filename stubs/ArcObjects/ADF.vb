' Stand-in for ArcObjects' ADF base classes and component categories (ESRI.ArcGIS.ADF): the
' command base class that ArcMap's commands derive from, and the MxCommands category registrar.
Imports Microsoft.Win32

Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>
    ''' A command that ArcMap creates, hands the application through OnCreate and clicks.
    ''' </summary>
    Public MustInherit Class BaseCommand
        Protected m_category As String
        Protected m_caption As String
        Protected m_message As String
        Protected m_toolTip As String
        Protected m_name As String
        Protected m_enabled As Boolean
        Protected m_checked As Boolean
        Protected m_bitmap As System.Drawing.Bitmap

        Public MustOverride Sub OnCreate(ByVal hook As Object)

        Public Overridable Sub OnClick()
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>
    ''' ArcMap's command category: a class key lists it under its implemented categories.
    ''' </summary>
    Public NotInheritable Class MxCommands
        Private Const CategoryKey As String = "\Implemented Categories\{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"

        Public Shared Sub Register(ByVal regKey As String)
            Registry.SetValue(regKey + CategoryKey, "", "")
        End Sub

        Public Shared Sub Unregister(ByVal regKey As String)
            ' The key is given from its root, HKEY_CLASSES_ROOT.
            Registry.ClassesRoot.DeleteSubKey(regKey.Substring(regKey.IndexOf("\") + 1) + CategoryKey, False)
        End Sub
    End Class

End Namespace
