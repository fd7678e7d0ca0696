''' <summary>
''' Stand-in for the maker's common library, which can't be had here. clsMUGSFSG only creates it.
''' </summary>
Public Class clsMUGLSUICommon
End Class
