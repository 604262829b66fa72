''' <summary>
''' Holds three Short counts describing a tube layout, each behind a plain read-write property, and
''' the ProgId attribute gives COM clients a name for creating the class.
''' </summary>
<System.Runtime.InteropServices.ProgId("TubeGeometry_NET.TubeGeometry")> _
Public Class TubeGeometry
    ' Private Data
    Private m_RowNumber As Short     ' Number of rows
    Private m_NumberOfTubes As Short ' Number of tubes
    Private m_PassNumber As Short        ' Number of passes

#Region " RowNumber property "
    Public Property RowNumber() As Short
        Get
            Return Me.m_RowNumber
        End Get
        Set(ByVal Value As Short)
            ' No range check: zero, negative or any other Short value is stored as given.
            Me.m_RowNumber = Value
        End Set
    End Property
#End Region

#Region " NumberOfTubes property "
    Public Property NumberOfTubes() As Short
        Get
            Return Me.m_NumberOfTubes
        End Get
        Set(ByVal Value As Short)
            ' Not checked against RowNumber or PassNumber, so the three values may disagree.
            Me.m_NumberOfTubes = Value
        End Set
    End Property
#End Region

#Region " PassNumber property "
    Public Property PassNumber() As Short
        Get
            Return Me.m_PassNumber
        End Get
        Set(ByVal Value As Short)
            Me.m_PassNumber = Value
        End Set
    End Property
#End Region

End Class
