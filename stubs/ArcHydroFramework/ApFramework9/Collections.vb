' Stand-in for the ApFramework9 library's collections (outside library of the same family):
' dCollection (values under keys, in order), ApError, and the layer and field descriptions
' ApLayers / ApLayer / ApFields / ApField that a command hands to the framework to be resolved
' against the map.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    ''' <summary>Values under keys, kept in the order they were added.</summary>
    Partial Public Class dCollection
        Implements IEnumerable

        Private ReadOnly m_keys As New List(Of String)
        Private ReadOnly m_values As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return m_values.Count
            End Get
        End Property

        ''' <summary>Adds a value under a key; a key already present gets the new value.</summary>
        Public Sub Add(ByVal value As Object, Optional ByVal key As Object = Nothing)
            Dim sKey As String = If(key Is Nothing, "", CStr(key))
            Dim n As Integer = IndexOfKey(sKey)
            If sKey <> "" AndAlso n >= 0 Then
                m_values(n) = value
            Else
                m_keys.Add(sKey)
                m_values.Add(value)
            End If
        End Sub

        Private Function IndexOfKey(ByVal key As String) As Integer
            For n As Integer = 0 To m_keys.Count - 1
                If String.Equals(m_keys(n), key, StringComparison.OrdinalIgnoreCase) Then Return n
            Next
            Return -1
        End Function

        ''' <summary>The value under a key, or at a (0-based) position when a number is given; Nothing when absent.</summary>
        Public Function GetValue(ByVal key As Object) As Object
            If key Is Nothing Then Return Nothing
            If TypeOf key Is Integer OrElse TypeOf key Is Short OrElse TypeOf key Is Long Then
                Dim n As Integer = CInt(key)
                If n < 0 OrElse n >= m_values.Count Then Return Nothing
                Return m_values(n)
            End If
            Dim k As Integer = IndexOfKey(CStr(key))
            ' a position given as text ("0"), as callers also write it
            Dim n2 As Integer
            If k < 0 AndAlso Integer.TryParse(CStr(key), n2) Then Return GetValue(n2)
            If k < 0 Then Return Nothing
            Return m_values(k)
        End Function

        ''' <summary>The value under a key as text ("" when absent).</summary>
        Public Function GetValueString(ByVal key As Object) As String
            Dim v As Object = GetValue(key)
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function

        Public Function ReturnKeys() As ArrayList
            Return New ArrayList(m_keys)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_values.GetEnumerator()
        End Function
    End Class

    Partial Public Class dCollectionClass
        Inherits dCollection
    End Class

    Partial Public Class ApError
        Public Property Number As Integer
        Public Property Description As String = ""
        Public Property Source As String = ""
    End Class

    ''' <summary>Splits "k1=v1;k2=v2" into a dCollection (keys upper-cased when bUpper).</summary>
    Friend Module ParamParser
        Friend Function Parse(ByVal text As String, ByVal sDelimiter As String, ByVal sAssign As String, ByVal bUpper As Boolean) As dCollection
            Dim c As New dCollection
            If String.IsNullOrEmpty(text) Then Return c
            If sDelimiter = "" Then sDelimiter = ";"
            If sAssign = "" Then sAssign = "="
            For Each part As String In text.Split(New String() {sDelimiter}, StringSplitOptions.RemoveEmptyEntries)
                Dim n As Integer = part.IndexOf(sAssign, StringComparison.Ordinal)
                Dim k As String = If(n < 0, part, part.Substring(0, n)).Trim()
                Dim v As String = If(n < 0, "", part.Substring(n + sAssign.Length)).Trim()
                If bUpper Then k = k.ToUpperInvariant()
                c.Add(v, k)
            Next
            Return c
        End Function
    End Module

    ''' <summary>One field a command needs: its tag, its name in the table and, once resolved, its index.</summary>
    Partial Public Class ApField
        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property [Alias] As String = ""
        Public Property FieldType As esriFieldType = esriFieldType.esriFieldTypeString
        Public Property Width As Integer
        Public Property Decimals As Integer
        Public Property MustExist As Short
        Public Property Required As Boolean
        Public Property AdditionalParams As String = ""
        Public Property Value As Object
        ''' <summary>Index of the field in the resolved table, -1 while unresolved.</summary>
        Public Property index As Integer = -1

        Public Function GetAdditionalParams(Optional ByVal sParams As String = "", Optional ByVal sDelimiter As String = ";", Optional ByVal sAssign As String = "=", Optional ByVal bUpper As Boolean = False) As dCollection
            Return ParamParser.Parse(If(sParams = "", AdditionalParams, sParams), sDelimiter, sAssign, bUpper)
        End Function
    End Class

    Partial Public Class ApFieldClass
        Inherits ApField
    End Class

    Partial Public Class ApFields
        Implements IEnumerable

        Private ReadOnly m_items As New dCollection

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Function Create(ByVal TagName As String, Optional ByVal MustExist As ApFieldMustExist = 0, _
                               Optional ByVal FieldType As esriFieldType = esriFieldType.esriFieldTypeString, _
                               Optional ByVal [Alias] As String = "", Optional ByVal Name As String = "", _
                               Optional ByVal Width As Integer = 0, Optional ByVal Decimals As Integer = 0, _
                               Optional ByVal AdditionalParams As String = "", Optional ByVal nRequired As Integer = 0) As ApField
            Dim f As New ApField
            f.TagName = TagName
            f.Name = If(String.IsNullOrEmpty(Name), TagName, Name)
            f.Alias = If([Alias], "")
            f.MustExist = CShort(MustExist)
            f.FieldType = FieldType
            f.Width = Width
            f.Decimals = Decimals
            f.AdditionalParams = If(AdditionalParams, "")
            f.Required = (nRequired <> 0)
            Return f
        End Function

        Public Sub Add(ByRef field As ApField, Optional ByRef key As String = Nothing)
            m_items.Add(field, If(key, field.TagName))
        End Sub

        Public Function Item(ByVal key As Object) As ApField
            Return CType(m_items.GetValue(key), ApField)
        End Function

        Public Function GetApFieldByTagName(ByVal tagName As String) As ApField
            For Each f As ApField In m_items
                If String.Equals(f.TagName, tagName, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

    Partial Public Class ApFieldsClass
        Inherits ApFields
    End Class

    ''' <summary>One layer or table a command needs, found in the map by the framework.</summary>
    Partial Public Class ApLayer
        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property [Alias] As String = ""
        Public Property Desc As String = ""
        Public Property LayerType As ApLayerType
        Public Property Creation As ApLayerCreation
        Public Property ShapeType As esriGeometryType = esriGeometryType.esriGeometryAny
        Public Property FeatureType As esriFeatureType = esriFeatureType.esriFTSimple
        Public Property CanCreate As Boolean
        Public Property ForInput As Boolean = True
        Public Property Required As Boolean = True
        Public Property hasZ As ApHas
        Public Property hasM As ApHas
        Public Property Template As String = ""
        Public Property AdditionalParams As String = ""
        Public Property Fields As ApFields = New ApFields
        Public Property pLayer As ILayer
        Public Property pTable As ITable

        Public Function GetAdditionalParams(Optional ByVal sParams As String = "", Optional ByVal sDelimiter As String = ";", Optional ByVal sAssign As String = "=", Optional ByVal bUpper As Boolean = False) As dCollection
            Return ParamParser.Parse(If(sParams = "", AdditionalParams, sParams), sDelimiter, sAssign, bUpper)
        End Function

        Public Overrides Function ToString() As String
            Return TagName & "=" & Name & If(pLayer Is Nothing AndAlso pTable Is Nothing, " (not found)", " (found)")
        End Function
    End Class

    Partial Public Class ApLayerClass
        Inherits ApLayer
    End Class

    Partial Public Class ApLayers
        Implements IEnumerable

        Private ReadOnly m_items As New dCollection

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Function Create(ByVal TagName As String, Optional ByVal ForInput As Boolean = True, _
                               Optional ByVal LayerType As ApLayerType = 0, Optional ByVal Creation As ApLayerCreation = 0, _
                               Optional ByVal pLayer As Object = Nothing, _
                               Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryAny, _
                               Optional ByVal FeatureType As esriFeatureType = esriFeatureType.esriFTSimple, _
                               Optional ByVal CanCreate As Boolean = False, Optional ByVal Name As String = "", _
                               Optional ByVal Desc As String = "", Optional ByVal [Alias] As String = "", _
                               Optional ByVal AdditionalParams As String = "", Optional ByVal hasZ As ApHas = 0, _
                               Optional ByVal hasM As ApHas = 0, Optional ByVal Template As String = "", _
                               Optional ByVal Required As Boolean = True) As ApLayer
            Dim l As New ApLayer
            l.TagName = TagName
            l.Name = If(String.IsNullOrEmpty(Name), TagName, Name)
            l.Alias = If([Alias], "")
            l.Desc = If(Desc, "")
            l.ForInput = ForInput
            l.LayerType = LayerType
            l.Creation = Creation
            l.pLayer = TryCast(pLayer, ILayer)
            l.ShapeType = ShapeType
            l.FeatureType = FeatureType
            l.CanCreate = CanCreate
            l.AdditionalParams = If(AdditionalParams, "")
            l.hasZ = hasZ
            l.hasM = hasM
            l.Template = If(Template, "")
            l.Required = Required
            Return l
        End Function

        Public Sub Add(ByRef layer As ApLayer, Optional ByRef key As String = Nothing)
            m_items.Add(layer, If(key, layer.TagName))
        End Sub

        Public Function Item(ByVal key As Object) As ApLayer
            Return CType(m_items.GetValue(key), ApLayer)
        End Function

        Public Function GetApLayerByTagName(ByRef tagName As String) As ApLayer
            For Each l As ApLayer In m_items
                If String.Equals(l.TagName, tagName, StringComparison.OrdinalIgnoreCase) Then Return l
            Next
            Return Nothing
        End Function

        Public Function GetApLayerByName(ByVal name As String) As ApLayer
            For Each l As ApLayer In m_items
                If String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase) Then Return l
            Next
            Return Nothing
        End Function

        Public Function GetApLayerByAlias(ByVal [alias] As String) As ApLayer
            For Each l As ApLayer In m_items
                If String.Equals(l.Alias, [alias], StringComparison.OrdinalIgnoreCase) Then Return l
            Next
            Return Nothing
        End Function

        ''' <summary>One line per layer: tag, name and whether it was found.</summary>
        Public Overloads Function toString(ByVal sDelimiter As String) As String
            If sDelimiter = "" Then sDelimiter = vbCrLf
            Return String.Join(sDelimiter, m_items.Cast(Of ApLayer)().Select(Function(l) l.ToString()))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

    Partial Public Class ApLayersClass
        Inherits ApLayers
    End Class

    ''' <summary>A field mapping used when features are copied: source field to target field.</summary>
    Partial Public Class TrnField
        Public Property FromField As String = ""
        Public Property ToField As String = ""
    End Class

    Partial Public Class TrnFields
        Implements IEnumerable

        Private ReadOnly m_items As New List(Of TrnField)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub Add(ByVal field As TrnField)
            m_items.Add(field)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

End Namespace
