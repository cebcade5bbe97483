' The form's property class, which OBJSimpleForm hands to the host through GetPropertyClass.
Public Class FormPropertyClass

End Class
