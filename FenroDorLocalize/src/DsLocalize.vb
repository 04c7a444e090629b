''' <summary>
''' Created by DcTcp.New. No member of it is called.
''' </summary>
Public Class DsLocalize
End Class
