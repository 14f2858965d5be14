''' <summary>
''' The program that installs the toolbox menu: each run clears the tools an earlier run added and
''' adds the "Relatorios" category with the seven report tools again.
''' </summary>
Public Module C3DMENU
    Public Sub Main()
        Global.C3DDLL.C3DDLL.DLLC3DDLLCommands.criaMenu()
    End Sub
End Module
