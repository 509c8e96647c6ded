''' <summary>
''' The business validation object that some screens create beside their own BL class. The screens
''' that declare it call no member of it, so it holds none.
''' </summary>
Public Class clsDALBusnValidation
End Class
