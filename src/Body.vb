Imports System.Text
Public Class Body
#Region "Private Data"
    ''' <summary>
    ''' The setter replaces this builder object rather than its contents, so references taken
    ''' earlier from Data keep pointing at the old builder.
    ''' </summary>
    Private m_Data As New StringBuilder
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

#End Region

#Region "Public Properties"
    Public Property Data() As StringBuilder
        Get
            Return m_Data
        End Get
        Set(ByVal Value As StringBuilder)
            m_Data = Value
        End Set
    End Property
#End Region
End Class
