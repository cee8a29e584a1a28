' Stands in for DevExpress DevExpress.Utils.Layout: table and stack panels on their Windows Forms twins.
Imports System.ComponentModel

Namespace DevExpress.Utils.Layout

    Public Class TablePanel
        Inherits TableLayoutPanel
    End Class


End Namespace
