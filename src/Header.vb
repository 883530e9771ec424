Imports System.Text
Imports System.Text.RegularExpressions

Public Class Header
#Region "Private Data"
    Private m_Field As String
    Private m_Data As String
    ''' <summary>
    ''' Rebuilt from scratch each time Data is assigned, so it always reflects the current header
    ''' value.
    ''' </summary>
    Private m_Attributes As New Hashtable()
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Because Data is set through its property, the attributes are already decoded when the
    ''' constructor returns.
    ''' </summary>
    Public Sub New(ByVal fld As String, ByVal dat As String)
        MyBase.New()
        Me.Field = fld
        Me.Data = dat
    End Sub
#End Region

#Region "Public Methods"
    Public ReadOnly Property Attributes() As Hashtable
        Get
            Return m_Attributes
        End Get
    End Property

    Public Function WithoutComment() As String
        ' Strips each parenthesised span whose characters are all in the class, which has no
        ' parentheses, so "a (b) c" becomes "a  c".
        Return Regex.Replace(Me.Data, "\(" & "[A-Za-z0-9\!\@\#\$\%\^\&\*\-_\" & "=\+\[\]\{\}\|\\\;\:\'\""\,\.\<\>\/\?\`\~\/\s]" & "*\)", "")
    End Function

    Public Sub DecodeHeaderAttributes()
        m_Attributes.Clear()  'reads in an array of semi-colon delimited key/value qualifiers (charset=us-ascii)
        ' For "text/plain; charset=""us-ascii""" this gives key "text/plain" mapped to Nothing and
        ' key "charset" mapped to "us-ascii".
        For Each attr As String In Data.Split(";"c)
            ' A limit of two keeps any later equals signs inside the value.
            Dim attrs As String() = attr.Split(New Char() {"="c}, 2)
            attrs(0) = attrs(0).TrimStart.TrimEnd
            If (attrs.Length = 2) Then
                attrs(1) = attrs(1).TrimStart.TrimStart(""""c).TrimEnd.TrimEnd(""""c)
                Me.Attributes(attrs(0)) = attrs(1)
            Else
                Me.Attributes(attrs(0)) = Nothing
            End If
        Next
    End Sub
#End Region

#Region "Public Properties"
    Public Property Field() As String
        Get
            Return m_Field
        End Get
        Set(ByVal Value As String)
            m_Field = Value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return m_Data
        End Get
        Set(ByVal Value As String)
            m_Data = Value
            DecodeHeaderAttributes()
        End Set
    End Property
#End Region
End Class
