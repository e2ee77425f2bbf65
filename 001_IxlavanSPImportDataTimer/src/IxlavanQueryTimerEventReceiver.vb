' Feature receiver with no overrides, so every feature event keeps base behavior.
Imports Microsoft.SharePoint

<System.Runtime.InteropServices.Guid("dd0cfd18-6127-43db-8cef-f718b31f000f")> _
Public Class IxlavanQueryTimerEventReceiver
    Inherits SPFeatureReceiver

End Class
