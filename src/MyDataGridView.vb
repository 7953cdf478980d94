' DataGridView subclass whose EnablePaint and DisableSelectionChange properties always read False
' and discard any value assigned to them.
Imports System

Public Class MyDataGridView
    Inherits DataGridView

    Public Sub New()
    End Sub

    Public Property EnablePaint As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property DisableSelectionChange As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

End Class
