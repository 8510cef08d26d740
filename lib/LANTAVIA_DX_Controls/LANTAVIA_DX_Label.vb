''' <summary>A LabelControl (the label of the LANTAVIA screens).</summary>
Public Class LANTAVIA_DX_Label
    Inherits DevExpress.XtraEditors.LabelControl
End Class
