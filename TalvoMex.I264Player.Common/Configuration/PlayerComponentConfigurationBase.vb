Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports log4net

Namespace Configuration
    ''' <summary>
    ''' Serves as the base class for player component specific configuration classes.
    ''' </summary>
    <JsonObjectAttribute(MemberSerialization.OptIn), _
    System.Serializable()> _
    Public MustInherit Class PlayerComponentConfigurationBase
        '''<summary>
        ''' Represents a dictionary containing states.
        '''</summary>
        Private Class StateDictionary : Inherits Dictionary(Of JsonProperty, Object)
            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class.
            '''</summary>
            Public Sub New()
                'nothing here
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class that has the specified initial capacity.
            '''</summary>
            ''' <param name = "capacity">The initial number of elements that the <see cref = "PlayerComponentConfigurationBase.StateDictionary" /> can contain.</param>
            ''' <exception cref = "T:System.ArgumentOutOfRangeException"><paramref name = "capacity" /> is less than 0.</exception>
            Public Sub New(ByVal capacity As Integer)
                MyBase.New(capacity)
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class that uses the specified <see cref="T:System.Collections.Generic.IEqualityComparer`1"/>.
            '''</summary>
            ''' <param name="comparer">The <see cref = "T:System.Collections.Generic.IEqualityComparer`1" /> implementation to use when comparing keys, or <null /> to use the default <see cref = "T:System.Collections.Generic.EqualityComparer`1" /> for the type of the key.</param>
            Public Sub New(ByVal comparer As IEqualityComparer(Of JsonProperty))
                MyBase.New(comparer)
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class that has the specified initial capacity and that uses the specified <see cref="T:System.Collections.Generic.IEqualityComparer`1"/>.
            '''</summary>
            ''' <param name="capacity">The initial number of elements that the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> can contain.</param>
            ''' <param name="comparer">The <see cref = "T:System.Collections.Generic.IEqualityComparer`1" /> implementation to use when comparing keys, or <null /> to use the default <see cref = "T:System.Collections.Generic.EqualityComparer`1" /> for the type of the key.</param>
            ''' <exception cref = "T:System.ArgumentOutOfRangeException"><paramref name = "capacity" /> is less than 0.</exception>
            Public Sub New(ByVal capacity As Integer, ByVal comparer As IEqualityComparer(Of JsonProperty))
                MyBase.New(capacity, comparer)
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class that contains elements copied from the specified IDictionary and uses the default <see cref="T:System.Collections.Generic.EqualityComparer`1"/> for the type of the key.
            '''</summary>
            ''' <param name="dictionary">The <see cref = "T:System.Collections.Generic.IDictionary`2" /> whose elements are copied to the new <see cref = "PlayerComponentConfigurationBase.StateDictionary" />.</param>
            ''' <exception cref = "T:System.ArgumentNullException">dictionary is nothing</exception>
            ''' <exception cref = "T:System.ArgumentException">dictionary contains one or more duplicate keys.</exception>
            Public Sub New(ByVal dictionary As IDictionary(Of JsonProperty, Object))
                MyBase.New(dictionary)
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class that contains elements copied from the specified IDictionary and uses the specified IEqualityComparer(Of T).
            '''</summary>
            ''' <param name="dictionary">The <see cref = "T:System.Collections.Generic.IDictionary`2" /> whose elements are copied to the new <see cref = "PlayerComponentConfigurationBase.StateDictionary" />.</param>
            ''' <param name="comparer">The <see cref = "T:System.Collections.Generic.IEqualityComparer`1" /> implementation to use when comparing keys, or <null /> to use the default <see cref = "T:System.Collections.Generic.EqualityComparer`1" /> for the type of the key.</param>
            ''' <exception cref = "T:System.ArgumentNullException">dictionary or comparer is nothing</exception>
            ''' <exception cref = "T:System.ArgumentException">dictionary contains one or more duplicate keys.</exception>
            Public Sub New(ByVal dictionary As IDictionary(Of JsonProperty, Object), ByVal comparer As IEqualityComparer(Of JsonProperty))
                MyBase.New(dictionary, comparer)
            End Sub

            '''<summary>
            ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase.StateDictionary"/> class with serialized data.
            '''</summary>
            '''<param name="info">A <see cref = "T:System.Runtime.Serialization.SerializationInfo" /> object containing the information required to serialize the <see cref = "PlayerComponentConfigurationBase.StateDictionary" />.</param>
            '''<param name="context">A <see cref = "T:System.Runtime.Serialization.StreamingContext" /> structure containing the source and destination of the serialized stream associated with the <see cref = "PlayerComponentConfigurationBase.StateDictionary" /></param>
            Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                              ByVal context As System.Runtime.Serialization.StreamingContext)
                MyBase.New(info, context)
            End Sub
        End Class

        '''<summary>
        ''' Represents the descriptor of a property.
        '''</summary>
        Private Class PropertyDescriptor : Implements ICloneable
            '''<summary>
            ''' Gets or sets the Json property for the configuration property.
            '''</summary>
            Public Property JsonProperty() As JsonProperty

            '''<summary>
            ''' Gets or sets current value of the property.
            '''</summary>
            Public Property Value() As Object

            '''<summary>
            ''' Gets or sets the validators for the property.
            '''</summary>
            Public Property Validators() As IEnumerable(Of ConfigurationValidatorBase)

            ''' <summary>
            ''' The value may be Nothing, but the property and the validators must not be. An empty
            ''' validator list means every value is accepted.
            ''' </summary>
            Public Sub New(ByVal jsonProperty As JsonProperty, ByVal value As Object, ByVal validators As IEnumerable(Of ConfigurationValidatorBase))
                If jsonProperty Is Nothing Then
                    Throw New ArgumentNullException("jsonProperty", "jsonProperty is nothing.")
                End If
                If validators Is Nothing Then
                    Throw New ArgumentNullException("validators", "validators is nothing.")
                End If

                Me.JsonProperty = jsonProperty
                Me.Value = value
                Me.Validators = validators
            End Sub

            '''<summary>
            ''' Creates a new <see cref = "T:System.Object" /> that is a copy of the current instance.
            '''</summary>
            ''' <returns>A new <see cref = "T:System.Object" /> that is a copy of this instance.</returns>
            Public Function Clone() As PropertyDescriptor
                ' This is a shallow copy. The JsonProperty and the validator sequence stay shared
                ' with the cached template, and only the Value slot belongs to the new descriptor,
                ' so setting it on one instance never reaches the template or other instances.
                Return New PropertyDescriptor(Me.JsonProperty, Me.Value, Me.Validators)
            End Function

            '''<summary>
            ''' Creates a new <see cref = "T:System.Object" /> that is a copy of the current instance.
            '''</summary>
            ''' <returns>A new <see cref = "T:System.Object" /> that is a copy of this instance.</returns>
            Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                Return Me.Clone
            End Function
        End Class

        '''<summary>
        ''' Serves as the internal states stack.
        '''</summary>
        Private _states As New Stack(Of StateDictionary)

        '''<summary>
        ''' Serves as the logger.
        '''</summary>
        Protected ReadOnly Log As ILog = Diagnostics.LoggingUtils.GetLog(Me.GetType())

        '''<summary>
        ''' Serves the configuration properties currently managed by this instance.
        '''</summary>
        Private ReadOnly _properties As IDictionary(Of String, PropertyDescriptor)

        '''<summary>
        ''' Serves as the template reference for configuration properties of each specific configuration class.
        '''</summary>
        Private Shared ReadOnly _propertyTemplates As New Dictionary(Of Type, IEnumerable(Of PropertyDescriptor))

        '''<summary>
        ''' Gets or sets the value of the specified property.
        '''</summary>
        ''' <param name = "name">The name of the property to get or set.</param>
        ''' <value>Am <see cref = "T:System.Object" /> that represents the value of the property.</value>
        ''' <returns>An <see cref = "T:System.Object" /> that represents the value of the property.</returns>
        ''' <exception cref = "T:System.InvalidOperationException">The set property access doesn't apply.</exception>
        ''' <exception cref = "T:System.ArgumentException">The value doesn't meet the validation requirements.</exception>
        ''' <exception cref = "T:System.Collections.Generic.KeyNotFoundException"><paramref name = "name" /> is not found.</exception>   
        Protected Default Property Item(ByVal name As String) As Object
            Get
                ' The key is JsonProperty.PropertyName, the serialized name, which can differ from
                ' the member name. An unknown name throws KeyNotFoundException.
                Return Me._properties(name).Value
            End Get
            Set(ByVal value As Object)
                ' Only the descriptor's Value slot changes here. The member reached through the
                ' ValueProvider, which SaveState, RollbackState and ResetToDefault use, is not
                ' written by this setter.
                Dim property_ = Me._properties(name)
                For Each validator In property_.Validators
                    ' Nothing is checked as Object. A validator that cannot handle the runtime
                    ' type is an error, not skipped. All validators run before the assignment, so
                    ' a failure leaves the old value in place.
                    If Not validator.CanValidate(If(value Is Nothing, GetType(Object), value.GetType)) Then
                        Throw New ArgumentException("Invalid property type.")
                    End If
                    validator.Validate(value)
                Next validator
                property_.Value = value
            End Set
        End Property

        '''<summary>
        ''' Gets the configuration property templates.
        '''</summary>
        ''' <returns>An <see cref = "T:System.Collections.Generic.IEnumerable`1" /> that hosts the templates.</returns>
        Private Function GetOrGeneratePropertyTemplates() As IEnumerable(Of PropertyDescriptor)
            ' Templates are cached per concrete type. The lock covers only dictionary access, so
            ' two threads can both build a template, and the later indexer write simply replaces
            ' the earlier one.
            Dim value As IEnumerable(Of PropertyDescriptor) = Nothing
            Dim tryGetTemplates = Function()
                                      SyncLock _propertyTemplates
                                          Return _propertyTemplates.TryGetValue(Me.GetType(), value)
                                      End SyncLock
                                  End Function
            If tryGetTemplates() Then
                Return value
            End If

            Dim resolver = New HookedDefaultContractResolver(True)
            Dim targetList = New List(Of PropertyDescriptor)

            ' Called once per property the resolver creates. Properties the contract marks as
            ' ignored get no descriptor and so cannot be reached through Item, SaveState or
            ' ResetToDefault.
            Dim onCreatedProperty = Sub(sender As Object, e As CreatedPropertyEventArgs)
                                        If e.Contract IsNot Nothing Then
                                            If e.Contract.Ignored Then
                                                Return
                                            End If
                                            ' The True argument includes validator attributes
                                            ' declared on overridden base members.
                                            Dim validators = e.Member.GetCustomAttributes(GetType(ConfigurationValidatorAttribute), True).Cast(Of ConfigurationValidatorAttribute)().Select(Function(attribute) attribute.ValidatorInstance).ToList()
                                            targetList.Add(New PropertyDescriptor(e.Contract, Nothing, validators))
                                        End If
                                    End Sub

            AddHandler resolver.CreatedProperty, AddressOf onCreatedProperty.Invoke

            Try
                resolver.ResolveContract(Me.GetType())
                ' An empty list means no CreatedProperty was raised during this resolve. Another
                ' thread may have stored templates meanwhile, so the cache is checked before
                ' resolving again without the cache.
                If targetList.Count = 0 Then
                    If tryGetTemplates() Then
                        Return value
                    End If
                    resolver.ResolveContractWithoutCache(Me.GetType())
                    If targetList.Count = 0 Then
                        If tryGetTemplates() Then
                            Return value
                        End If
                        ' Reached only when neither resolve produced a property and no template
                        ' exists for this type.
                        Throw New InvalidOperationException("The class doesn't have anything to serialize.")
                    End If
                End If

                SyncLock _propertyTemplates
                    _propertyTemplates(Me.GetType()) = targetList
                End SyncLock
                Return targetList
            Finally
                ' A second AddressOf on the same method and target yields an equal delegate, so
                ' this removes the handler added above.
                RemoveHandler resolver.CreatedProperty, AddressOf onCreatedProperty.Invoke
            End Try
        End Function

        '''<summary>
        ''' Initializes a new instance of the <see cref="PlayerComponentConfigurationBase"/> class.
        '''</summary>
        Protected Sub New()
            ' Each instance gets its own clones of the shared templates. Two properties with the
            ' same PropertyName make ToDictionary throw ArgumentException.
            _properties = GetOrGeneratePropertyTemplates().ToDictionary(Function(d) d.JsonProperty.PropertyName, Function(d) d.Clone)
            ' ResetToDefault is overridable and runs from the base constructor, before a derived
            ' class's field initializers and constructor body. An override must not rely on them,
            ' and derived initializers can overwrite what it sets.
            ResetToDefault()
        End Sub

        '''<summary>
        ''' Discards the saved state.
        '''</summary>
        ''' <exception cref = "T:System.InvalidOperationException">The saved state stack is empty.</exception>
        Public Overridable Sub DiscardSavedState()
            ' Pop throws InvalidOperationException when no state has been saved.
            Me._states.Pop()
        End Sub

        '''<summary>
        ''' Rolls the current state back to the previously saved state.
        '''</summary>
        ''' <exception cref = "T:System.InvalidOperationException">The saved state stack is empty.</exception>
        Public Overridable Sub RollbackState()
            ' The state is popped before it is applied, so it is gone even if the rollback throws
            ' partway through.
            Me.RollbackStateRecursive(Me, Me._states.Pop())
        End Sub

        Private Sub RollbackStateRecursive(ByVal element As PlayerComponentConfigurationBase, ByVal state As StateDictionary)
            Diagnostics.LoggingUtils.Enter(Log, "RollbackStateRecursive")
            For Each entry In state
                ' Nested values are written into whatever object the property holds now. If the
                ' nested object was replaced after SaveState, the old values go into the
                ' replacement.
                If TypeOf entry.Value Is StateDictionary Then
                    RollbackStateRecursive(entry.Key.ValueProvider.GetValue(element), DirectCast(entry.Value, StateDictionary))
                Else
                    Log.DebugFormat("{0} = {1}", entry.Key.PropertyName, entry.Value)
                    entry.Key.ValueProvider.SetValue(element, entry.Value)
                End If
            Next entry
            Diagnostics.LoggingUtils.Exit(Log, "RollbackStateRecursive")
        End Sub

        '''<summary>
        ''' Saves the current state.
        '''</summary>
        ''' <exception cref = "T:System.OutOfMemoryException">The stack is too large.</exception>
        Public Overridable Sub SaveState()
            ' Each SaveState must be paired with exactly one RollbackState or DiscardSavedState,
            ' because the states form a stack.
            Me._states.Push(SaveStateRecursive(Me))
        End Sub

        Private Shared Function IsNestedConfigurationObject(ByVal prop As PropertyDescriptor) As Boolean
            ' The test uses the declared property type, not the runtime value.
            Return GetType(PlayerComponentConfigurationBase).IsAssignableFrom(prop.JsonProperty.PropertyType)
        End Function

        Private Function SaveStateRecursive(ByVal element As PlayerComponentConfigurationBase) As StateDictionary
            Diagnostics.LoggingUtils.Enter(Log, "SaveStateRecursive")
            Dim copy As New StateDictionary(element._properties.Count)
            For Each property_ In element._properties.Values
                If IsNestedConfigurationObject(property_) Then
                    ' recursive case - for properties that derive from this class.
                    Dim value = SaveStateRecursive(property_.JsonProperty.ValueProvider.GetValue(element))
                    copy.Item(property_.JsonProperty) = value
                Else
                    ' collection check
                    If GetType(ICollection).IsAssignableFrom(property_.JsonProperty.PropertyType) Then
                        Continue For
                    End If
                    Dim value = property_.JsonProperty.ValueProvider.GetValue(element)
                    Log.DebugFormat("{0} = {1}", property_.JsonProperty.PropertyName, value)
                    copy.Item(property_.JsonProperty) = value
                End If
            Next property_
            Diagnostics.LoggingUtils.Exit(Log, "SaveStateRecursive")
            Return copy
        End Function

        '''<summary>
        ''' Resets the configuration properties to their specified default values.
        '''</summary>
        Public Overridable Sub ResetToDefault()
            For Each property_ In Me._properties.Values
                If IsNestedConfigurationObject(property_) Then
                    ' there is an edge case that the property itself is null here; therefore this null check is a must.
                    Dim subelement As PlayerComponentConfigurationBase = property_.JsonProperty.ValueProvider.GetValue(Me)
                    If subelement Is Nothing Then
                        ' Activator.CreateInstance needs a public parameterless constructor. The
                        ' new object's own constructor already resets it to defaults, so no
                        ' further reset is needed.
                        property_.JsonProperty.ValueProvider.SetValue(Me, Activator.CreateInstance(property_.JsonProperty.PropertyType))
                    Else
                        subelement.ResetToDefault()
                    End If
                Else
                    Dim defaultValue = property_.JsonProperty.DefaultValue
                    If TypeOf defaultValue Is String AndAlso Not property_.JsonProperty.PropertyType.Equals(GetType(String)) Then
                        ' A string default on a non-string property is parsed as a JSON string.
                        ' For example, a default of 00:00:05 on a TimeSpan property becomes a
                        ' five-second TimeSpan.
                        defaultValue = JsonConvert.DeserializeObject(String.Format("""{0}""", defaultValue), property_.JsonProperty.PropertyType)
                    End If
                    If defaultValue Is Nothing AndAlso property_.JsonProperty.PropertyType.IsValueType Then
                        ' A value type with no default gets its zero value, such as 0 or False,
                        ' instead of Nothing.
                        defaultValue = Activator.CreateInstance(property_.JsonProperty.PropertyType)
                    End If
                    property_.JsonProperty.ValueProvider.SetValue(Me, defaultValue)
                End If
            Next property_
        End Sub
    End Class
End Namespace
