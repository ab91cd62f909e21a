Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace LURITSWCFServiceTest
    
    ''' <summary>
    ''' Carries one outgoing file for UploadTransactionFile. The data contract Name and Namespace
    ''' must match the service's contract exactly, or DataContractSerializer will not match the
    ''' incoming elements and the properties stay Nothing. The Serializable attribute matters only
    ''' to formatter-based serialization, which is where the field attributes below apply.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="TransactionFile", [Namespace]:="http://schemas.datacontract.org/2004/07/LURITS.Services.Contracts")>  _
    Public Class TransactionFile
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds any received elements that this class has no member for, so sending the same
        ''' object back to the service keeps them. It is excluded from formatter-based serialization
        ''' because only the data contract serializer uses it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter-based deserialization accept data that lacks this field.
        ''' The field is left as Nothing instead of the call failing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContentField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FileNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NationalEmisNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransactionTypeField As String
        
        ''' <summary>
        ''' Browsable(false) hides this from property grids. DataContractSerializer reaches it
        ''' through IExtensibleDataObject, not as a data member.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The raw file bytes. In XML, DataContractSerializer writes a byte array as base64 text.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Content() As Byte()
            Get
                Return Me.ContentField
            End Get
            Set
                ' The change check compares references, not contents. Assigning the same array
                ' again raises nothing, and a different array with identical bytes does raise
                ' PropertyChanged. Editing the current array in place never raises it.
                If (Object.ReferenceEquals(Me.ContentField, value) <> true) Then
                    Me.ContentField = value
                    Me.RaisePropertyChanged("Content")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FileName() As String
            Get
                Return Me.FileNameField
            End Get
            Set
                ' Strings are also compared by reference. Two separate String instances with the
                ' same text each raise the event, while assigning Nothing over Nothing raises
                ' nothing.
                If (Object.ReferenceEquals(Me.FileNameField, value) <> true) Then
                    Me.FileNameField = value
                    Me.RaisePropertyChanged("FileName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NationalEmisNumber() As String
            Get
                Return Me.NationalEmisNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NationalEmisNumberField, value) <> true) Then
                    Me.NationalEmisNumberField = value
                    Me.RaisePropertyChanged("NationalEmisNumber")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A plain string with no checking here. The values the service accepts are decided on the
        ''' service side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransactionType() As String
            Get
                Return Me.TransactionTypeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TransactionTypeField, value) <> true) Then
                    Me.TransactionTypeField = value
                    Me.RaisePropertyChanged("TransactionType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Deserialization sets members through these setters, but a freshly created object has no
        ''' subscribers yet, so nothing is notified then.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Reading the event's delegate into a local first means a handler removed between the
            ' Nothing check and the call cannot cause a null invocation.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Returned by both download methods of the client below. It groups the FeedbackFiles for one
    ''' NationalEmisNumber and follows the same contract-namespace rule as TransactionFile.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Feedback", [Namespace]:="http://schemas.datacontract.org/2004/07/LURITS.Services.Contracts")>  _
    Public Class Feedback
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FeedbackFilesField() As FeedbackFile
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NationalEmisNumberField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This may be Nothing when the reply omits the element, because the field is optional, so
        ''' check it before looping. Replacing one element inside the array raises no
        ''' PropertyChanged; only assigning a different array does.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FeedbackFiles() As FeedbackFile()
            Get
                Return Me.FeedbackFilesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FeedbackFilesField, value) <> true) Then
                    Me.FeedbackFilesField = value
                    Me.RaisePropertyChanged("FeedbackFiles")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NationalEmisNumber() As String
            Get
                Return Me.NationalEmisNumberField
            End Get
            Set
                ' Same reference comparison as the other setters: an equal but separate string
                ' still raises the event.
                If (Object.ReferenceEquals(Me.NationalEmisNumberField, value) <> true) Then
                    Me.NationalEmisNumberField = value
                    Me.RaisePropertyChanged("NationalEmisNumber")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Local copy of the delegate, for the same reason as in TransactionFile.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same shape as TransactionFile without NationalEmisNumber, which is carried once on
    ''' the parent Feedback instead of on each file.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="FeedbackFile", [Namespace]:="http://schemas.datacontract.org/2004/07/LURITS.Services.Contracts")>  _
    Public Class FeedbackFile
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContentField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FileNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransactionTypeField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Content() As Byte()
            Get
                Return Me.ContentField
            End Get
            Set
                ' Reference comparison again, so in-place byte edits go unnoticed by
                ' PropertyChanged subscribers.
                If (Object.ReferenceEquals(Me.ContentField, value) <> true) Then
                    Me.ContentField = value
                    Me.RaisePropertyChanged("Content")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FileName() As String
            Get
                Return Me.FileNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FileNameField, value) <> true) Then
                    Me.FileNameField = value
                    Me.RaisePropertyChanged("FileName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransactionType() As String
            Get
                Return Me.TransactionTypeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TransactionTypeField, value) <> true) Then
                    Me.TransactionTypeField = value
                    Me.RaisePropertyChanged("TransactionType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Subscribers are called synchronously, on whatever thread runs the setter.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Proxy that forwards each call through ClientBase's Channel to the remote service. Each call
    ''' blocks until a reply arrives or the binding's timeout expires. Communication and service
    ''' faults surface as exceptions from the channel. ClientBase is IDisposable, so the owner
    ''' should close the proxy, or abort it after a failure.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class SchoolSystemsDataServiceClient
        Inherits System.ServiceModel.ClientBase(Of SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.ISchoolSystemsDataService)
        Implements SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.ISchoolSystemsDataService
        
        ''' <summary>
        ''' Reads the endpoint for this contract from the application configuration. This needs
        ''' exactly one endpoint configured for the contract.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the configured endpoint whose name equals endpointConfigurationName.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses the named endpoint's binding and settings but sends to remoteAddress, given as a
        ''' URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, with the address already built as an EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file: the binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Sends the whole TransactionFile, bytes included, in one message, and returns the
        ''' service's string reply unchanged. The binding's message size limits apply to Content.
        ''' </summary>
        Public Function UploadTransactionFile(ByVal transactionFile As SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.TransactionFile) As String Implements SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.ISchoolSystemsDataService.UploadTransactionFile
            Return MyBase.Channel.UploadTransactionFile(transactionFile)
        End Function
        
        ''' <summary>
        ''' Asks for the feedback for one EMIS number and returns the deserialized Feedback, or
        ''' Nothing if the service replies with none.
        ''' </summary>
        Public Function DownloadFeedbackFile(ByVal nationalEmisNumber As String) As SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.Feedback Implements SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.ISchoolSystemsDataService.DownloadFeedbackFile
            Return MyBase.Channel.DownloadFeedbackFile(nationalEmisNumber)
        End Function
        
        ''' <summary>
        ''' Passes the file name list to the service unchanged. What an empty or Nothing array means
        ''' is decided by the service.
        ''' </summary>
        Public Function DownloadFeedbackFileByName(ByVal nationalEmisNumber As String, ByVal files() As String) As SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.Feedback Implements SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest.ISchoolSystemsDataService.DownloadFeedbackFileByName
            Return MyBase.Channel.DownloadFeedbackFileByName(nationalEmisNumber, files)
        End Function
    End Class
End Namespace
