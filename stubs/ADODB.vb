' Stand-in for ADO (ADODB), a Windows COM server that no registry serves: a Recordset kept in memory, with
' only the members that Ds2Rs and a COM caller reading the result use.
Namespace ADODB

    Public Class Recordset
        Public ReadOnly Property Fields As New Fields(Me)
        Friend ReadOnly Records As New List(Of Object())
        Friend Position As Integer

        Public Sub Open()
            Records.Clear()
            Position = 0
        End Sub

        Public Sub AddNew()
            Records.Add(New Object(Fields.Count - 1) {})
            Position = Records.Count - 1
        End Sub

        ' A field's value is written into the current record as it is set, so nothing is left to save.
        Public Sub Update()
        End Sub

        Public Sub MoveFirst()
            Position = 0
        End Sub

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                EOF = Position >= Records.Count
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly recordset As Recordset
        Private ReadOnly list As New List(Of Field)

        Friend Sub New(ByVal recordset As Recordset)
            Me.recordset = recordset
        End Sub

        Public Sub Append(ByVal name As String)
            list.Add(New Field With {.Name = name, .Recordset = recordset, .Ordinal = list.Count})
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Count = list.Count
            End Get
        End Property

        ' By position, or by name as ADO does, ignoring case.
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                If TypeOf index Is String Then Return list.Find(Function(f) String.Equals(f.Name, index, StringComparison.OrdinalIgnoreCase))
                Item = list(index)
            End Get
        End Property
    End Class

    Public Class Field
        Public Property Name As String
        Friend Recordset As Recordset
        Friend Ordinal As Integer

        Public Property Value As Object
            Get
                Value = Recordset.Records(Recordset.Position)(Ordinal)
            End Get
            Set(ByVal value As Object)
                Recordset.Records(Recordset.Position)(Ordinal) = value
            End Set
        End Property
    End Class

End Namespace
