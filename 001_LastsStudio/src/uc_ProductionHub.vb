''' <summary>
''' The Production Hub panel, registered by obj_Dockbar at load. Its Guid is the panel id.
''' </summary>
<Runtime.InteropServices.Guid("3c5f4f0e-8a52-4d59-9f2e-6b1d2a7c9e41")>
Public Class uc_ProductionHub
    Inherits UserControl

End Class
