''' <summary>
''' Holds an offset and a count as two plain integer properties, both starting at 0, with no checks
''' on the values stored.
''' </summary>
Friend Class Marker

#Region " Declerations "

    Private _offSet As Integer
    Private _count As Integer

#End Region

#Region " Properties "

    Public Property OffSet() As Integer
        Get
            Return Me._offSet
        End Get
        Set(ByVal value As Integer)
            Me._offSet = value
        End Set
    End Property

    Public Property Count() As Integer
        Get
            Return Me._count
        End Get
        Set(ByVal value As Integer)
            Me._count = value
        End Set
    End Property

#End Region

End Class
