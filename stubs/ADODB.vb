' Stand-in for the ADO library (ADODB), a Windows COM server that no registry serves: a Recordset
' kept in memory, with only the members that Ds2Rs and a COM caller reading the result use.
Namespace ADODB

    Public Class Recordset
        Public ReadOnly Property Fields As Fields
        Friend ReadOnly Records As New List(Of Object())
        Friend Position As Integer

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        ' Opens the recordset empty, with the fields appended so far.
        Public Sub Open()
            Records.Clear()
            Position = 0
        End Sub

        Public Sub AddNew()
            Records.Add(New Object(Fields.Count - 1) {})
            Position = Records.Count - 1
        End Sub

        ' Field values are written into the current record as they are set, so there is nothing left to save.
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

        Public ReadOnly Property RecordCount As Integer
            Get
                RecordCount = Records.Count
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
            list.Add(New Field(recordset, name, list.Count))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Count = list.Count
            End Get
        End Property

        ' By position, or by name as ADO does, ignoring case.
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                If TypeOf index Is String Then
                    Item = list.First(Function(f) String.Equals(f.Name, index, StringComparison.OrdinalIgnoreCase))
                Else
                    Item = list(CInt(index))
                End If
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly recordset As Recordset
        Private ReadOnly ordinal As Integer
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal recordset As Recordset, ByVal name As String, ByVal ordinal As Integer)
            Me.recordset = recordset
            Me.Name = name
            Me.ordinal = ordinal
        End Sub

        Public Property Value As Object
            Get
                Value = recordset.Records(recordset.Position)(ordinal)
            End Get
            Set(ByVal value As Object)
                recordset.Records(recordset.Position)(ordinal) = value
            End Set
        End Property
    End Class

End Namespace
