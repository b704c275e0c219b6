' Declares OH, one ObjectsHandler shared by every IronMan instance, through which the other
' partial files call hideObject and releaseObject.
Imports GTA

Partial Public Class IronMan
    Inherits Script

#Region "Objects management"
    Private Shared OH As ObjectsHandler
#End Region

End Class
