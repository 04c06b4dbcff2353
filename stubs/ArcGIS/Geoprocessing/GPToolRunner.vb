' Stand-in plumbing, not part of the host's libraries: what the host's tool dialog does with a
' tool of the registered function factories: find it by name, fill its parameters from text,
' Validate, then Execute with a cancel tracker, the environments and the messages.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Module GPToolRunner

        Private ReadOnly FactoryCache As New Dictionary(Of Type, IGPFunctionFactory)

        ''' <summary>The factories registered in the GPFunctionFactories category, in order.</summary>
        Public Function Factories() As IList(Of IGPFunctionFactory)
            Dim list As New List(Of IGPFunctionFactory)
            For Each clsid As Guid In ComponentCategories.Members("GPFunctionFactories")
                Dim t As Type = ComClasses.Resolve(clsid)
                If t Is Nothing Then Continue For
                SyncLock FactoryCache
                    Dim f As IGPFunctionFactory = Nothing
                    If Not FactoryCache.TryGetValue(t, f) Then
                        f = TryCast(Activator.CreateInstance(t), IGPFunctionFactory)
                        FactoryCache(t) = f
                    End If
                    If f IsNot Nothing Then list.Add(f)
                End SyncLock
            Next
            Return list
        End Function

        ''' <summary>The tool of that name from the registered factories; a name "Tool_alias" is
        ''' looked up as Tool in the factory of that alias. Nothing when no factory has it.</summary>
        Public Function Find(ByVal toolName As String) As IGPFunction
            If String.IsNullOrEmpty(toolName) Then Return Nothing
            For Each f As IGPFunctionFactory In Factories()
                Dim fn As IGPFunction = TryGet(f, toolName)
                If fn IsNot Nothing Then Return fn
            Next
            Dim i As Integer = toolName.LastIndexOf("_"c)
            If i <= 0 Then Return Nothing
            Dim bare As String = toolName.Substring(0, i)
            Dim toolboxAlias As String = toolName.Substring(i + 1)
            For Each f As IGPFunctionFactory In Factories()
                If Not String.Equals(f.Alias, toolboxAlias, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim fn As IGPFunction = TryGet(f, bare)
                If fn IsNot Nothing Then Return fn
            Next
            Return Nothing
        End Function

        Private Function TryGet(ByVal f As IGPFunctionFactory, ByVal name As String) As IGPFunction
            Try
                Return f.GetFunction(name)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The host's geoprocessing option "overwrite the outputs of geoprocessing
        ''' operations", handed to each run's settings.</summary>
        Public Property OverwriteOutput As Boolean

        ''' <summary>The environments of a run: those the factories offer and the host's own
        ''' (output coordinate system, extent), each holding the session's value where a tool or
        ''' the geoprocessor has set one.</summary>
        Public Function NewEnvironmentManager() As GPEnvironmentManagerClass
            Dim mgr As New GPEnvironmentManagerClass() With {.OverwriteOutput = OverwriteOutput}
            For Each f As IGPFunctionFactory In Factories()
                Dim envs As IEnumGPEnvironment = Nothing
                Try
                    envs = f.GetFunctionEnvironments()
                Catch ex As Exception
                End Try
                If envs Is Nothing Then Continue For
                envs.Reset()
                Dim env As IGPEnvironment = envs.Next()
                While env IsNot Nothing
                    If mgr.FindEnvironment(env.Name) Is Nothing Then mgr.Environments.Add(env)
                    env = envs.Next()
                End While
            Next
            If mgr.FindEnvironment("outputCoordinateSystem") Is Nothing Then
                mgr.Environments.Add(New GPEnvironmentClass() With {.Name = "outputCoordinateSystem", .DisplayName = "Output Coordinate System", .DataType = New GPSpatialReferenceTypeClass(), .Value = New GPSpatialReferenceClass()})
            End If
            If mgr.FindEnvironment("extent") Is Nothing Then
                mgr.Environments.Add(New GPEnvironmentClass() With {.Name = "extent", .DisplayName = "Extent", .DataType = New GPStringTypeClass(), .Value = New GPStringClass()})
            End If
            For i As Integer = 0 To mgr.Environments.Count - 1
                Dim env As IGPEnvironment = CType(mgr.Environments.Element(i), IGPEnvironment)
                Dim v As Object = ESRI.ArcGIS.Geoprocessor.Geoprocessor.SessionValue(env.Name)
                If v Is Nothing Then Continue For
                If TypeOf v Is IGPValue Then
                    env.Value = CType(v, IGPValue)
                ElseIf env.DataType IsNot Nothing Then
                    env.Value = env.DataType.CreateValue(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            Return mgr
        End Function

        ''' <summary>The default value (as text) that a factory gives an environment, or Nothing.</summary>
        Public Function DefaultEnvironmentValue(ByVal name As String) As String
            For Each f As IGPFunctionFactory In Factories()
                Dim envs As IEnumGPEnvironment = Nothing
                Try
                    envs = f.GetFunctionEnvironments()
                Catch ex As Exception
                End Try
                If envs Is Nothing Then Continue For
                envs.Reset()
                Dim env As IGPEnvironment = envs.Next()
                While env IsNot Nothing
                    If String.Equals(env.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso env.Value IsNot Nothing Then Return env.Value.GetAsText()
                    env = envs.Next()
                End While
            Next
            Return Nothing
        End Function

        ''' <summary>Sets a parameter's value from text as the tool dialog does: through the
        ''' parameter's data type (multivalues "a;b", value tables "a b;c d"); "#" or empty text
        ''' leaves it empty.</summary>
        Public Sub SetParameterText(ByVal parameter As IGPParameter, ByVal text As String)
            If text Is Nothing OrElse text = "#" Then text = ""
            Dim value As IGPValue = parameter.Value
            If value Is Nothing AndAlso parameter.DataType Is Nothing Then
                value = New GPStringClass() With {.Value = text}
            ElseIf value Is Nothing Then
                value = New GPUtilitiesClass().CreateParameterValue(text, parameter.DataType, parameter.Direction)
            Else
                value.SetAsText(text)
            End If
            parameter.Value = value
            parameter.Altered = text <> ""
        End Sub

        ''' <summary>Runs a tool by name with its values as text, in parameter order, as the
        ''' host's tool dialog runs it: ParameterInfo, the values set, Validate (its messages kept),
        ''' then Execute with a cancel tracker, the environments and the messages. True when no
        ''' message is an error.</summary>
        Public Function Run(ByVal toolName As String, ByVal values As IList(Of String), ByVal messages As IGPMessages) As Boolean
            Dim tool As IGPFunction = Find(toolName)
            If tool Is Nothing Then
                messages.AddError(816, "ERROR 000816: The tool is not valid: " & toolName)
                Return False
            End If
            Dim params As IArray = Nothing
            Return RunFunction(tool, values, messages, params)
        End Function

        ''' <summary>Runs a tool with its values as text; params receives the parameters with
        ''' their values (derived outputs as the tool set them).</summary>
        Public Function RunFunction(ByVal tool As IGPFunction, ByVal values As IList(Of String), ByVal messages As IGPMessages, ByRef params As IArray) As Boolean
            params = tool.ParameterInfo
            If params Is Nothing Then
                messages.AddError(1, "The tool " & tool.Name & " has no parameters (its configuration was not found).")
                Return False
            End If
            For i As Integer = 0 To params.Count - 1
                Dim p As IGPParameter = CType(params.Element(i), IGPParameter)
                Dim text As String = If(values IsNot Nothing AndAlso i < values.Count, values(i), Nothing)
                If text Is Nothing OrElse text = "#" Then
                    If p.Value Is Nothing AndAlso p.DataType IsNot Nothing Then p.Value = p.DataType.CreateValue(Nothing)
                    Continue For
                End If
                SetParameterText(p, text)
            Next
            ' As the host does, a tool whose licence is not to be had does not run.
            If Not tool.IsLicensed() Then
                messages.AddError(824, "ERROR 000824: The tool is not licensed.")
                Return False
            End If
            Dim envMgr As GPEnvironmentManagerClass = NewEnvironmentManager()
            Dim validation As IGPMessages
            Try
                validation = tool.Validate(params, True, envMgr)
            Catch ex As Exception
                messages.AddError(1, "Validate: " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
            Dim failed As Boolean = False
            If validation IsNot Nothing Then
                For i As Integer = 0 To validation.Count - 1
                    Dim m As IGPMessage = validation.GetMessage(i)
                    If m Is Nothing OrElse (m.IsInformational() AndAlso String.IsNullOrEmpty(m.Description)) Then Continue For
                    If m.IsError() Then
                        failed = True
                        Dim name As String = If(i < params.Count, CType(params.Element(i), IGPParameter).Name, "")
                        messages.AddError(m.ErrorCode, If(name = "", "", name & ": ") & m.Description)
                    Else
                        messages.Add(m)
                    End If
                Next
            End If
            If failed Then Return False
            Try
                tool.Execute(params, New ESRI.ArcGIS.Display.CancelTrackerClass(), envMgr, messages)
            Catch ex As Exception
                messages.AddError(1, ex.GetType().Name & ": " & ex.Message)
            End Try
            Return messages.MaxSeverity <> esriGPMessageSeverity.esriGPMessageSeverityError
        End Function

    End Module

End Namespace
