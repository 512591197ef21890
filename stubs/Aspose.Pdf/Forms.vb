' Stand-in for Aspose.Pdf (paid, not served): the form fields of a PDF (its AcroForm), read through
' PDFsharp. A signature field can be removed; "flattening" one removes the field (no served package
' merges a field's appearance into the page).

Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced

Namespace Forms

    Public Class Form
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Friend Function FieldArray() As PdfArray
            Dim acro = _doc.Inner.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If acro Is Nothing Then Return Nothing
            Return acro.Elements.GetArray("/Fields")
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Dim a = FieldArray()
                Return If(a Is Nothing, 0, a.Elements.Count)
            End Get
        End Property

        Public ReadOnly Property Fields As Field()
            Get
                Dim a = FieldArray()
                If a Is Nothing Then Return New Field() {}
                Dim list As New List(Of Field)
                For i = 0 To a.Elements.Count - 1
                    Dim dict = a.Elements.GetDictionary(i)
                    If dict Is Nothing Then Continue For
                    If dict.Elements.GetName("/FT") = "/Sig" Then
                        list.Add(New SignatureField(_doc, dict))
                    Else
                        list.Add(New Field(_doc, dict))
                    End If
                Next
                Return list.ToArray()
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Field
            Get
                Return Fields.FirstOrDefault(Function(f) f.FullName = name)
            End Get
        End Property

        Friend Sub RemoveField(dict As PdfDictionary)
            Dim a = FieldArray()
            If a IsNot Nothing Then
                For i = a.Elements.Count - 1 To 0 Step -1
                    If a.Elements.GetDictionary(i) Is dict Then a.Elements.RemoveAt(i)
                Next
            End If
            For Each page As PdfPage In _doc.Inner.Pages
                Dim annots = page.Elements.GetArray("/Annots")
                If annots Is Nothing Then Continue For
                For i = annots.Elements.Count - 1 To 0 Step -1
                    If annots.Elements.GetDictionary(i) Is dict Then annots.Elements.RemoveAt(i)
                Next
            Next
        End Sub
    End Class

    Public Class Field
        Protected ReadOnly Doc As Document
        Friend ReadOnly Dict As PdfDictionary

        Friend Sub New(doc As Document, dict As PdfDictionary)
            Me.Doc = doc
            Me.Dict = dict
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return Dict.Elements.GetString("/T")
            End Get
        End Property

        Public ReadOnly Property Rect As Rectangle
            Get
                Dim r = Dict.Elements.GetRectangle("/Rect")
                Return New Rectangle(Math.Min(r.X1, r.X2), Math.Min(r.Y1, r.Y2), Math.Max(r.X1, r.X2), Math.Max(r.Y1, r.Y2))
            End Get
        End Property

        ''' <summary>Number (from 1) of the page whose annotations hold the field.</summary>
        Public ReadOnly Property PageIndex As Integer
            Get
                For i = 0 To Doc.Inner.PageCount - 1
                    Dim annots = Doc.Inner.Pages(i).Elements.GetArray("/Annots")
                    If annots Is Nothing Then Continue For
                    For j = 0 To annots.Elements.Count - 1
                        If annots.Elements.GetDictionary(j) Is Dict Then Return i + 1
                    Next
                Next
                Return 1
            End Get
        End Property

        ''' <summary>Takes the field out of the form and its page.</summary>
        Public Sub Flatten()
            ' Flattening here drops the field and its widget, so the field's look also leaves the
            ' page, unlike Aspose, which keeps the appearance as page content.
            Doc.Form.RemoveField(Dict)
        End Sub
    End Class

    Public Class SignatureField
        Inherits Field

        Friend Sub New(doc As Document, dict As PdfDictionary)
            MyBase.New(doc, dict)
        End Sub
    End Class

    ''' <summary>A PKCS#7 signature made from a certificate file.</summary>
    Public Class PKCS7
        ''' <summary>
        ''' The certificate file and password are ignored in this stub, unlike Aspose, which loads
        ''' the signing certificate from them.
        ''' </summary>
        Public Sub New(pfxFile As String, password As String)
        End Sub
    End Class

End Namespace
