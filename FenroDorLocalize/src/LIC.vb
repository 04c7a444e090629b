''' <summary>
''' Exposes five shared functions, each returning one string from the graphic resource set, so
''' callers reach those values without using the resources directly.
''' </summary>
Public Class LIC
    ''' <summary>
    ''' The class holds no fields, so each call reads the resource again.
    ''' </summary>
    Public Shared Function SuiteControls() As String
        Return My.Resources.graphic.LIC_SuiteControls
    End Function
    Public Shared Function CommandBars() As String
        Return My.Resources.graphic.LIC_CommandBars
    End Function
    Public Shared Function DockingPane() As String
        Return My.Resources.graphic.LIC_DockingPane
    End Function
    Public Shared Function PropertyGrid() As String
        Return My.Resources.graphic.LIC_PropertyGrid
    End Function
    Public Shared Function ReportControl() As String
        Return My.Resources.graphic.LIC_ReportControl
    End Function
End Class
