' Declares an internal subclass of the DevExpress FilterControl that adds no members of its own.
Imports DevExpress.XtraEditors

Friend Class SearchControl
    Inherits FilterControl
End Class
