''' <summary>
''' Describes one spreadsheet title: the cell range from First to Last, the value to place there,
''' and the font and colour to draw it with. Each field is read and written only through its
''' matching property, with no checks, so any range string is kept as given.
''' </summary>
Public Class Xls_title
    Private _first As String
    Private _last As String
    Private _value As Object
    Private _font As System.Drawing.Font
    Private _color As System.Drawing.Color
    ''' <summary>
    ''' Stores every argument as given, and the font object is kept by reference rather than copied.
    ''' </summary>
    Sub New(ByVal First As String, ByVal Last As String, ByVal value As Object, ByVal your_font As System.Drawing.Font, ByVal color As System.Drawing.Color)
        _first = First
        _last = Last
        _value = value
        _font = your_font
        _color = color
    End Sub
    ''' <summary>
    ''' Defaults to the single cell A1 with no value and 10-point regular Arial; the colour stays at
    ''' Color.Empty.
    ''' </summary>
    Public Sub New()
        _first = "A1"
        _last = "A1"
        _value = Nothing
        _font = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
    End Sub
    Public Property First() As String
        Get
            Return _first
        End Get

        Set(ByVal value As String)
            _first = value
        End Set
    End Property
    'cell end
    Public Property Last() As String
        Get
            Return _last
        End Get
        Set(ByVal value As String)
            _last = value
        End Set
    End Property
    'title value
    Public Property Value() As Object
        Get
            Return _value
        End Get
        Set(ByVal value As Object)
            _value = value
        End Set
    End Property
    Public Property font() As System.Drawing.Font
        Get
            Return _font
        End Get

        Set(ByVal value As System.Drawing.Font)
            _font = value
        End Set
    End Property
    Public Property color() As System.Drawing.Color
        Get
            Return _color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _color = value
        End Set
    End Property
End Class
