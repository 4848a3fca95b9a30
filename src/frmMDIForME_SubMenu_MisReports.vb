Partial Class frmMDIForME
End Class
