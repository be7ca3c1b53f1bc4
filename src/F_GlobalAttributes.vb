''' <summary>
''' Exposes PG_GlobalValues.SelectedObject through SelectedObject, keeping no value of its own in
''' the form.
''' </summary>
Public Class F_GlobalAttributes


    Public Property SelectedObject As Object
        Get
            Return PG_GlobalValues.SelectedObject
        End Get
        Set(value As Object)
            PG_GlobalValues.SelectedObject = value
        End Set
    End Property
End Class
