' Simple holder pairing a block's ObjectId with a dictionary of attribute strings; the dictionary
' starts empty and can be replaced through its property.
Imports Autodesk.AutoCAD.DatabaseServices


Namespace BrimeBex
Public Class BlockInfo
    Private mBlockId As ObjectId
    ' Property to get/set mBlockId
    Public Property BlockId() As ObjectId
        Get
            Return mBlockId
        End Get
        Set(ByVal value As ObjectId)
            mBlockId = value
        End Set
    End Property

    Public Property Attributes() As Dictionary(Of String, String)
        Get
            Return mAttributes
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            mAttributes = value
        End Set
    End Property
    Private mAttributes As New Dictionary(Of String, String)
End Class
End Namespace
