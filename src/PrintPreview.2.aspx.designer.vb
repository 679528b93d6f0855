Option Strict On
Option Explicit On


Partial Public Class EMR_PrintPreview

End Class
