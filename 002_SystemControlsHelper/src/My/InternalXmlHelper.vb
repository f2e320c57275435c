#If Not _MyType = "Empty" Then

Namespace My
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Partial Friend NotInheritable Class InternalXmlHelper
        ''' <summary>
        ''' Private constructor: only the shared members are used, never an instance.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads or writes only the first element of source. An empty sequence reads as Nothing and
        ''' leaves everything unchanged on write.
        ''' </summary>
        Public Shared Property Value(ByVal source As Global.System.Collections.Generic.IEnumerable(Of Global.System.Xml.Linq.XElement)) As String
            Get
                ' The loop acts as a first-item fetch because it returns on its first pass. For
                ' elements <a>1</a><a>2</a> the result is "1". Falling out of the loop means the
                ' sequence was empty.
                For Each item As Global.System.Xml.Linq.XElement In source
                    Return item.Value
                Next
                Return Nothing
            End Get
            Set(ByVal value As String)
                ' The Exit For below stops after the first element. Assigning "x" to
                ' <a>1</a><a>2</a> gives <a>x</a><a>2</a>, and the source is enumerated only as
                ' far as its first item.
                For Each item As Global.System.Xml.Linq.XElement In source
                    item.Value = value
                    Exit For
                Next
            End Set
        End Property

        ''' <summary>
        ''' Same first-element rule. A missing attribute reads as Nothing, and writing Nothing
        ''' removes the attribute.
        ''' </summary>
        Public Shared Property AttributeValue(ByVal source As Global.System.Collections.Generic.IEnumerable(Of Global.System.Xml.Linq.XElement), ByVal name As Global.System.Xml.Linq.XName) As String
            Get
                For Each item As Global.System.Xml.Linq.XElement In source
                    ' The explicit XAttribute-to-String conversion gives Nothing for a missing
                    ' attribute instead of throwing.
                    Return CType(item.Attribute(name), String)
                Next
                Return Nothing
            End Get
            Set(ByVal value As String)
                For Each item As Global.System.Xml.Linq.XElement In source
                    ' SetAttributeValue adds the attribute when it is absent and replaces its
                    ' value when it is present.
                    item.SetAttributeValue(name, value)
                    Exit For
                Next
            End Set
        End Property


        ''' <summary>
        ''' Applies the same read and write rules directly to one element. Nothing guards source, so
        ''' a Nothing element fails with a NullReferenceException on both read and write.
        ''' </summary>
        Public Shared Property AttributeValue(ByVal source As Global.System.Xml.Linq.XElement, ByVal name As Global.System.Xml.Linq.XName) As String
            Get
                Return CType(source.Attribute(name), String)
            End Get
            Set(ByVal value As String)
                source.SetAttributeValue(name, value)
            End Set
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Public Shared Function CreateAttribute(ByVal name As Global.System.Xml.Linq.XName, ByVal value As Object) As Global.System.Xml.Linq.XAttribute
            ' XAttribute rejects a null value, so a Nothing value yields no attribute rather than
            ' an exception.
            If value Is Nothing Then Return Nothing
            ' The value is typed as Object so any type can be passed, and the XAttribute
            ' constructor turns it into its text form.
            Return New Global.System.Xml.Linq.XAttribute(name, value)
        End Function

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Public Shared Function CreateNamespaceAttribute(ByVal name As Global.System.Xml.Linq.XName, ByVal ns As Global.System.Xml.Linq.XNamespace) As Global.System.Xml.Linq.XAttribute
            ' The attribute's value is the namespace name string. The name argument decides what
            ' it declares, such as a default namespace or a particular prefix.
            Dim attribute As Global.System.Xml.Linq.XAttribute = New Global.System.Xml.Linq.XAttribute(name, ns.NamespaceName)
            ' The annotation marks this declaration so RemoveNamespaceAttributes can find it.
            ' Declarations without it are never removed.
            attribute.AddAnnotation(ns)
            Return attribute
        End Function

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Public Shared Function RemoveNamespaceAttributes(ByVal ns As Global.System.Xml.Linq.XNamespace(), ByVal obj As Object) As Object
            ' A Nothing namespace list or a Nothing object skips all work, and obj is returned
            ' unchanged.
            If ns IsNot Nothing AndAlso obj IsNot Nothing Then
                Dim e As Global.System.Xml.Linq.XElement = TryCast(obj, Global.System.Xml.Linq.XElement)

                If e IsNot Nothing Then
                    Return RemoveNamespaceAttributes(ns, e)
                Else
                    ' A value that is not an element is tried as an enumerable. A value that is
                    ' neither falls through and is returned as given.
                    Dim oList As Global.System.Collections.IEnumerable = TryCast(obj, Global.System.Collections.IEnumerable)

                    If oList IsNot Nothing Then
                        Return RemoveNamespaceAttributes(ns, oList)
                    End If
                End If
            End If

            Return obj
        End Function

        ''' <summary>
        ''' Edits the element in place and returns the same instance, so callers may use the result
        ''' or ignore it.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Public Shared Function RemoveNamespaceAttributes(ByVal ns As Global.System.Xml.Linq.XNamespace(), ByVal e As Global.System.Xml.Linq.XElement) As Global.System.Xml.Linq.XElement
            ' Only this element's own attributes are checked; descendants are not visited.
            If ns IsNot Nothing AndAlso e IsNot Nothing Then
                Dim attribute As Global.System.Xml.Linq.XAttribute = e.FirstAttribute

                While attribute IsNot Nothing
                    ' Taken before any removal, because a removed attribute is detached and no
                    ' longer leads to the rest.
                    Dim nextAttribute As Global.System.Xml.Linq.XAttribute = attribute.NextAttribute

                    ' Only declarations that carry an XNamespace annotation qualify, which means
                    ' those built by CreateNamespaceAttribute. Ordinary attributes and unannotated
                    ' xmlns declarations are skipped.
                    If attribute.IsNamespaceDeclaration Then
                        Dim attributeNamespace As Global.System.Xml.Linq.XNamespace = attribute.Annotation(Of Global.System.Xml.Linq.XNamespace)()

                        If attributeNamespace IsNot Nothing Then
                            ' A linear scan over ns. The first match removes the declaration and
                            ' ends the scan, so Remove is called at most once per attribute.
                            For i As Integer = 0 To ns.Length - 1
                                ' XNamespace instances are atomized, so this comparison matches
                                ' identical namespace names.
                                If attributeNamespace = ns(i) Then
                                    attribute.Remove()
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    attribute = nextAttribute
                End While
            End If

            Return e
        End Function

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Public Shared Function GetNamespace(ByRef xns As Global.System.Xml.Linq.XNamespace, ByVal ns As String) As Global.System.Xml.Linq.XNamespace
            ' xns serves as a cache held by the caller. The first call, with xns Nothing, fills it
            ' from ns through XNamespace.Get, and later calls return the stored value without
            ' reading ns. For example, a first call with "urn:a" stores that namespace, and a
            ' later call passing "urn:b" still returns the "urn:a" namespace.
            If xns Is Nothing Then
                xns = Global.System.Xml.Linq.XNamespace.Get(ns)
            End If

            Return xns
        End Function

        ''' <summary>
        ''' Holds one namespace array so each method can take only the item as its argument. Every
        ''' call applies the same removal with that array.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Private NotInheritable Class RemoveNamespaceAttributesClosure
            ''' <summary>
            ''' Set once in the constructor and read by both methods. The array reference is shared
            ''' with whoever passed it, not copied.
            ''' </summary>
            Private ReadOnly m_ns As Global.System.Xml.Linq.XNamespace()

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Sub New(ByVal ns As Global.System.Xml.Linq.XNamespace())
                m_ns = ns
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Function ProcessXElement(ByVal elem As Global.System.Xml.Linq.XElement) As Global.System.Xml.Linq.XElement
                ' Forwards to the shared element overload, so a Nothing elem comes back as
                ' Nothing.
                Return InternalXmlHelper.RemoveNamespaceAttributes(m_ns, elem)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Function ProcessObject(ByVal obj As Object) As Object
                ' Unlike the shared Object overload, this handles elements only. A sequence or any
                ' other value is returned untouched rather than processed.
                Dim elem As Global.System.Xml.Linq.XElement = TryCast(obj, Global.System.Xml.Linq.XElement)
                If elem IsNot Nothing Then
                    Return InternalXmlHelper.RemoveNamespaceAttributes(m_ns, elem)
                Else
                    Return obj
                End If
            End Function
        End Class
    End Class
End Namespace
#End If
