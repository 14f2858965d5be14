' Hooks into AutoCAD's extension load cycle. When the assembly loads, Initialize takes the running
' AutoCAD COM application object and uses it to initialize a Land and a Roadway interop
' application, which are kept in shared fields. Terminate does nothing on unload.
Imports Autodesk.AutoCAD.ApplicationServices
Namespace C3DDLL
Public Class DLLC3DDLLApp
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
    ''' <summary>
    ''' Shared, so one pair of interop objects exists for the loaded assembly rather than one per
    ''' instance.
    ''' </summary>
    Private Shared _aeccXApplication As Autodesk.AECC.Interop.UiLand.AeccApplication
    Private Shared _aeccXRoadwayApplication As Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        Dim acadApp As Autodesk.AutoCAD.Interop.IAcadApplication = _
         Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication

        _aeccXApplication = New Autodesk.AECC.Interop.UiLand.AeccApplication
        _aeccXApplication.Init(acadApp)

        _aeccXRoadwayApplication = New Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication
        _aeccXRoadwayApplication.Init(acadApp)

    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate


    End Sub
End Class
End Namespace
