Class BarcodesResult
    Friend Text As String
    Friend Count As Integer
End Class
Class BarcodesResultCollection
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Keys use case-insensitive hashing and comparison, so texts differing only in letter case
    ''' share one entry, and that entry keeps the casing of the first text added.
    ''' </summary>
    Private hash As Hashtable
    Sub New()
        hash = New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Count = hash.Count
        End Get
    End Property
    ' Index is a position in the order GetEnumerator gives.
    Default Public ReadOnly Property Item(ByVal Index As Integer) As BarcodesResult
        Get
            ' Each read copies the current values into a new ArrayList and indexes it, so the cost
            ' grows with Count. Indexes run from 0 to Count - 1; anything else makes ArrayList
            ' throw.
            Item = CType(New ArrayList(hash.Values).Item(Index), BarcodesResult)
        End Get
    End Property
    Friend Sub Add(ByVal Text As String)
        Dim Data As BarcodesResult
        ' A missing key makes the Hashtable indexer return Nothing instead of throwing, which
        ' selects the create branch.
        Data = CType(hash.Item(Text), BarcodesResult)
        If Data Is Nothing Then
            Data = New BarcodesResult
            Data.Text = Text
            hash.Add(Data.Text, Data)
        End If
        ' A new entry starts at 0 and is raised here to 1. Each repeat of the same text (ignoring
        ' case) adds one more.
        Data.Count += 1
    End Sub
    ''' <summary>
    ''' Keeps only texts added at least MinHeight times. With MinHeight 2, counts {"A":3, "B":1}
    ''' leave only "A". A MinHeight of 0 or less keeps every entry.
    ''' </summary>
    Friend Sub Remove(ByVal MinHeight As Integer)
        Dim Data As BarcodesResult
        Dim x As Hashtable
        Dim en As Collections.IEnumerator
        ' Survivors go into a fresh table built with the same comparers, because changing a
        ' Hashtable while enumerating it throws InvalidOperationException.
        x = New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
        en = hash.Values.GetEnumerator()
        Do While en.MoveNext()
            Data = CType(en.Current, BarcodesResult)
            If Data.Count >= MinHeight Then
                x.Add(Data.Text, Data)
            End If
        Loop
        hash = x
    End Sub
    ''' <summary>
    ''' Enumerates BarcodesResult objects, not keys.
    ''' </summary>
    Friend Function GetEnumerator() As System.Collections.IEnumerator
        Return hash.Values.GetEnumerator()
    End Function
    Private Function _GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
Class BarcodeSymbols
    Friend Value As Integer, Text As String, Text1 As String, Text2 As String, Parity As String, Encoding As String
    ''' <summary>
    ''' Text1 and Text2 stay Nothing with this overload.
    ''' </summary>
    Friend Sub New(ByVal Value As Integer, ByVal Text As String, ByVal Parity As String, ByVal Encoding As String)
        Me.Value = Value : Me.Text = Text : Me.Parity = Parity : Me.Encoding = Encoding
    End Sub
    Friend Sub New(ByVal Value As Integer, ByVal Text As String, ByVal Text1 As String, ByVal Text2 As String, ByVal Parity As String, ByVal Encoding As String)
        Me.Value = Value : Me.Text = Text : Me.Text1 = Text1 : Me.Text2 = Text2 : Me.Parity = Parity : Me.Encoding = Encoding
    End Sub
End Class
MustInherit Class BarcodeDef
    Private IsBitByBit As Boolean = False
    Friend MustOverride ReadOnly Property MinBarCount() As Integer
    Private SymbLength As Integer = 0
    Private Barcode_Length As Integer = 0
    Private BarcodeWidths As Integer = 2

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Derived classes may override this fixed default of 10.
    ''' </summary>
    Public Overridable ReadOnly Property MaxFktNW() As Integer
        Get
            Return 10
        End Get
    End Property

    Private Tolerance As Double = 0.47
    ''' <summary>
    ''' Starts at 0.47. Unlike the other overridable values here, it can be set at run time.
    ''' </summary>
    Public Overridable Property PctNWTolerance() As Double
        Get
            Return Tolerance
        End Get
        Set(ByVal value As Double)
            Tolerance = value
        End Set
    End Property

    Public Overridable ReadOnly Property PctMinWhiteSpace() As Double
        Get
            Return 2.0
        End Get
    End Property

    ''' <summary>
    ''' Returns 2 unless overridden. This is the same threshold that Remove accepts as its argument.
    ''' </summary>
    Public Overridable ReadOnly Property MinHeight() As Integer
        Get
            Return 2
        End Get
    End Property

    Friend MustOverride Function Decode(ByVal symbol As String) As String

    Friend Property IsBarcodeBitByBit() As Boolean
        Get
            Return IsBitByBit
        End Get
        Set(ByVal Value As Boolean)
            IsBitByBit = Value
        End Set
    End Property

    Friend Property SymbolLength() As Integer
        Get
            Return SymbLength
        End Get
        Set(ByVal Value As Integer)
            SymbLength = Value
        End Set
    End Property

    Friend Property BarcodeLength() As Integer
        Get
            Return Barcode_Length
        End Get
        Set(ByVal Value As Integer)
            Barcode_Length = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 2 and is both settable and overridable.
    ''' </summary>
    Friend Overridable Property BarWidths() As Integer
        Get
            Return BarcodeWidths
        End Get
        Set(ByVal value As Integer)
            BarcodeWidths = value
        End Set
    End Property

End Class
