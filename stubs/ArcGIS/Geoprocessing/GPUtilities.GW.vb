' Stand-in for the host's geoprocessing utilities (ESRI.ArcGIS.Geoprocessing.GPUtilities): the
' helpers a tool uses to check its parameter values and to unpack and pack them.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGPUtilities
        Function InternalValidate(ByVal paramInfo As IArray, ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal checkExistence As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Function UnpackGPValue(ByVal param As Object) As IGPValue
        Sub PackGPValue(ByVal value As IGPValue, ByVal param As IGPParameter)
        Function CreateParameterValue(ByVal text As String, ByVal dataType As IGPDataType, ByVal direction As esriGPParameterDirection) As IGPValue
        Sub DecodeFeatureLayer(ByVal value As IGPValue, <Runtime.InteropServices.Out> ByRef featureClass As IFeatureClass, <Runtime.InteropServices.Out> ByRef queryFilter As IQueryFilter)
        Function DecodeDETable(ByVal value As IGPValue) As IDETable
        Function FindField(ByVal value As IGPValue, ByVal fieldName As String) As IField
        Function OpenDataset(ByVal value As IGPValue) As IDataset
        Function Exists(ByVal value As IGPValue) As Boolean
        Sub Delete(ByVal value As IGPValue)
    End Interface

    ''' <summary>The geoprocessing utilities: parameter checks against data types and domains,
    ''' and the unpacking and packing of parameter values.</summary>
    Partial Public Class GPUtilities
        Implements IGPUtilities

        ''' <summary>Checks each value against its parameter: a required input must have a value,
        ''' and a value must belong to the parameter's domain. One message per parameter.</summary>
        Public Function InternalValidate(ByVal paramInfo As IArray, ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal checkExistence As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPUtilities.InternalValidate
            Dim messages As New GPMessagesClass()
            For i As Integer = 0 To paramInfo.Count - 1
                Dim info As IGPParameter = CType(paramInfo.Element(i), IGPParameter)
                Dim value As IGPValue = If(i < paramValues.Count, UnpackGPValue(paramValues.Element(i)), Nothing)
                Dim msg As New GPMessageClass()
                If info.ParameterType = esriGPParameterType.esriGPParameterTypeRequired AndAlso info.Direction = esriGPParameterDirection.esriGPParameterDirectionInput AndAlso (value Is Nothing OrElse value.IsEmpty()) Then
                    msg.Type = esriGPMessageType.esriGPMessageTypeError
                    msg.ErrorCode = 735
                    msg.Description = "Value is required"
                ElseIf value IsNot Nothing AndAlso Not value.IsEmpty() AndAlso checkExistence AndAlso info.Direction = esriGPParameterDirection.esriGPParameterDirectionInput AndAlso NamesData(value) AndAlso Not Exists(value) Then
                    msg.Type = esriGPMessageType.esriGPMessageTypeError
                    msg.ErrorCode = 732
                    msg.Description = "Dataset " & value.GetAsText() & " does not exist or is not supported"
                ElseIf value IsNot Nothing AndAlso Not value.IsEmpty() AndAlso TypeOf value Is IField AndAlso Not FieldFound(paramValues, info, value.GetAsText()) Then
                    msg.Type = esriGPMessageType.esriGPMessageTypeError
                    msg.ErrorCode = 728
                    msg.Description = "Field " & value.GetAsText() & " does not exist within table"
                ElseIf value IsNot Nothing AndAlso Not value.IsEmpty() AndAlso info.Domain IsNot Nothing Then
                    Dim m As IGPMessage = info.Domain.MemberOf(value)
                    If m IsNot Nothing AndAlso m.IsError() Then msg.Type = m.Type : msg.ErrorCode = m.ErrorCode : msg.Description = m.Description
                End If
                messages.Add(msg)
            Next
            Return messages
        End Function

        ''' <summary>Whether a value names data that must exist as an input: a dataset, layer,
        ''' table view, file or folder.</summary>
        Private Shared Function NamesData(ByVal value As IGPValue) As Boolean
            Return TypeOf value Is DataElementBase OrElse TypeOf value Is GPFeatureLayer OrElse TypeOf value Is GPTableView OrElse TypeOf value Is GPRasterLayerClass
        End Function

        ''' <summary>Whether a field parameter's field is in the table its dependency names (true
        ''' when there is no such table to look in).</summary>
        Private Function FieldFound(ByVal paramValues As IArray, ByVal info As IGPParameter, ByVal fieldName As String) As Boolean
            If info.Dependencies Is Nothing OrElse info.Dependencies.Count = 0 Then Return True
            Dim dependency As String = CStr(info.Dependencies.Element(0))
            For j As Integer = 0 To paramValues.Count - 1
                Dim p As IGPParameter = TryCast(paramValues.Element(j), IGPParameter)
                If p Is Nothing OrElse Not String.Equals(p.Name, dependency, StringComparison.OrdinalIgnoreCase) Then Continue For
                If p.Value Is Nothing OrElse p.Value.IsEmpty() OrElse OpenDataset(p.Value) Is Nothing Then Return True
                Return FindField(p.Value, fieldName) IsNot Nothing
            Next
            Return True
        End Function

        ''' <summary>The value of a parameter, or the value itself when given one.</summary>
        Public Function UnpackGPValue(ByVal param As Object) As IGPValue Implements IGPUtilities.UnpackGPValue
            If TypeOf param Is IGPParameter Then Return CType(param, IGPParameter).Value
            Return TryCast(param, IGPValue)
        End Function

        Public Sub PackGPValue(ByVal value As IGPValue, ByVal param As IGPParameter) Implements IGPUtilities.PackGPValue
            param.Value = value
        End Sub

        Public Function CreateParameterValue(ByVal text As String, ByVal dataType As IGPDataType, ByVal direction As esriGPParameterDirection) As IGPValue Implements IGPUtilities.CreateParameterValue
            Return dataType.CreateValue(text)
        End Function

        ''' <summary>The feature class a feature layer or feature class value names, and a
        ''' filter of the layer's definition query and selected features (Nothing when the value
        ''' names the whole class).</summary>
        Public Sub DecodeFeatureLayer(ByVal value As IGPValue, <Runtime.InteropServices.Out> ByRef featureClass As IFeatureClass, <Runtime.InteropServices.Out> ByRef queryFilter As IQueryFilter) Implements IGPUtilities.DecodeFeatureLayer
            featureClass = Nothing
            queryFilter = Nothing
            If value Is Nothing Then Return
            Dim o As Object = GPData.Resolve(value.GetAsText())
            If TypeOf o Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                featureClass = CType(o, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
                Dim where As String = GPData.LayerWhereClause(CType(o, ESRI.ArcGIS.Carto.ILayer))
                If where <> "" Then queryFilter = New QueryFilterClass() With {.WhereClause = where}
            Else
                featureClass = TryCast(o, IFeatureClass)
            End If
        End Sub

        ''' <summary>The data element of a table, feature class or layer value: the value itself,
        ''' with its dataset's schema; Nothing when it names no data.</summary>
        Public Function DecodeDETable(ByVal value As IGPValue) As IDETable Implements IGPUtilities.DecodeDETable
            If value Is Nothing OrElse value.IsEmpty() Then Return Nothing
            Return TryCast(value, IDETable)
        End Function

        ''' <summary>The field of that name in the schema of a table, feature class or layer
        ''' value, or Nothing.</summary>
        Public Function FindField(ByVal value As IGPValue, ByVal fieldName As String) As IField Implements IGPUtilities.FindField
            Dim de As IDETable = DecodeDETable(value)
            If de Is Nothing OrElse String.IsNullOrEmpty(fieldName) Then Return Nothing
            Dim i As Integer = de.Fields.FindField(fieldName)
            Return If(i < 0, Nothing, de.Fields.Field(i))
        End Function

        ''' <summary>The dataset a value names: a layer's or table view's data, a view of the
        ''' session, or the dataset at its catalog path; Nothing when there is none.</summary>
        Public Function OpenDataset(ByVal value As IGPValue) As IDataset Implements IGPUtilities.OpenDataset
            If value Is Nothing Then Return Nothing
            Return GPData.OpenByText(value.GetAsText())
        End Function

        ''' <summary>Whether what a value names exists: a layer, table or view of that name, a
        ''' dataset at its path, or a file or folder.</summary>
        Public Function Exists(ByVal value As IGPValue) As Boolean Implements IGPUtilities.Exists
            If value Is Nothing OrElse value.IsEmpty() Then Return False
            Dim path As String = value.GetAsText()
            Return GPData.Resolve(path) IsNot Nothing OrElse IO.File.Exists(path) OrElse IO.Directory.Exists(path)
        End Function

        ''' <summary>Deletes what a value names: a view of the session, a dataset at its path, or
        ''' a file or folder.</summary>
        Public Sub Delete(ByVal value As IGPValue) Implements IGPUtilities.Delete
            If value Is Nothing OrElse value.IsEmpty() Then Return
            Dim path As String = value.GetAsText()
            SyncLock GPData.Views
                Dim view As ITable = Nothing
                If GPData.Views.TryGetValue(path, view) Then
                    GPData.Views.Remove(path)
                    CType(view, IDataset).Delete()
                    Return
                End If
            End SyncLock
            Dim ds As IDataset = GPData.OpenPath(path)
            If ds IsNot Nothing Then
                ds.Delete()
            ElseIf IO.File.Exists(path) Then
                IO.File.Delete(path)
            ElseIf IO.Directory.Exists(path) Then
                IO.Directory.Delete(path, True)
            End If
        End Sub
    End Class

    Partial Public Class GPUtilitiesClass
        Inherits GPUtilities
    End Class

End Namespace
