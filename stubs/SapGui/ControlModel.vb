' Stand-in for the SAP GUI controls that GuiXT hosts (grid, tree, text edit, toolbar, picture, HTML
' viewer): builds them from the "controls" part of the screen model.
Namespace StandIn
    Partial Public Class ControlModel
    End Class
End Namespace
