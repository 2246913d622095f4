' Stand-in for the SAP GUI entry in the running object table: GetObject("SAPGUI") gives the running
' SAP GUI (Mono's GetObject cannot reach it); any other request goes to the Visual Basic runtime.
Public Module RunningObjects
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If PathName = "SAPGUI" Then
            If StandIn.ScreenModel.Current Is Nothing Then Throw New Exception("Cannot create ActiveX component.")
            Return StandIn.ScreenModel.App
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module
