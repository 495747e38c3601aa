' Holds completion arguments and handler signatures for asynchronous web service calls, plus
' enumerations serialized to XML under one fixed namespace. Each CompletedEventArgs class receives
' the object array produced when a call finishes, along with any error, the cancel flag and the
' caller's user state, and passes the last three to AsyncCompletedEventArgs. Its read-only
' properties call RaiseExceptionIfNecessary first, so reading a value after a failed or cancelled
' call throws instead of returning data. They then cast one fixed slot of the array to a typed
' value. Handler delegates whose argument is plain AsyncCompletedEventArgs belong to calls that
' return no value.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PTSReportServer
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListParameterStatesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the array handed over at completion. Every property of this class reads it by
        ''' position, so the slot order used by whoever builds the array is the contract these
        ''' properties depend on.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly can build these arguments. The error, cancel
        ''' flag and user state go to the base class, which exposes them as Error, Cancelled and
        ''' UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array reference is stored as given and not copied, so later writes to that array
            ' by its creator show up through Result.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Throws before any slot is read when the call failed or was cancelled. A recorded
                ' error comes out wrapped in a TargetInvocationException, and a cancellation
                ' raises an InvalidOperationException.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is cast to a String array. If the slot is Nothing, the property returns
                ' Nothing rather than an empty array, so callers must check before looping over
                ' it.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateReportEditSessionCompletedEventHandler(ByVal sender As Object, ByVal e As CreateReportEditSessionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CreateReportEditSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Two slots are read from this array: slot 0 as the String result and slot 1 as the
        ''' Warning array. The array needs at least two elements, or reading Warnings throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Built only inside this assembly. The base constructor records the outcome that every
        ''' property below checks before reading the array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Every property repeats this check, so each read on a failed call throws again. A
                ' failure is never turned into a Nothing result.
                Me.RaiseExceptionIfNecessary
                ' CType from Object to String goes through the language's runtime conversion, so a
                ' non-string slot such as the Integer 5 would come back as the text "5" instead of
                ' failing.
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Warnings() As Warning()
            Get
                ' Warnings does not depend on Result having been read first: reading it alone
                ' still runs the error check before anything else.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 must already hold a Warning array or Nothing. A Nothing slot returns
                ' Nothing, not an empty warning list, and any other array type throws
                ' InvalidCastException.
                Return CType(Me.results(1),Warning())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetItemLinkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only slot 0 is used here, so an array with one element is enough.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Same shape as every other constructor in this namespace: the outcome goes to the base
        ''' class and the raw values stay here.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reading Result on a cancelled call throws, even when the array happens to hold a
                ' value in slot 0.
                Me.RaiseExceptionIfNecessary
                ' A Nothing slot gives back Nothing. Callers cannot tell an absent value from a
                ' missing string except by checking for Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListExecutionSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single-slot array, read only by Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Any of exception, cancelled and userState may be Nothing or False. Only the first two
        ''' decide whether Result throws.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Gatekeeper for the read below. Without it, a failed call would hand back
                ' whatever the array held, often Nothing, with no sign of the error.
                Me.RaiseExceptionIfNecessary
                ' Cast straight to a String array with no conversion, so the slot must hold
                ' exactly that array type or Nothing.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetExecutionOptionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Two slots: slot 0 for the String result and slot 1 for a ScheduleDefinitionOrReference
        ''' value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The results array may be Nothing on a failed call. Properties never reach it in that
        ''' case, because the error check throws first.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Checked separately in each property, so reading Item alone is just as guarded as
                ' reading Result.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 holds the primary String value of this call.
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Item() As ScheduleDefinitionOrReference
            Get
                ' Runs the same error and cancel check before touching slot 1.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is cast to ScheduleDefinitionOrReference. Whatever object sits there is
                ' returned as the same instance the array holds.
                Return CType(Me.results(1),ScheduleDefinitionOrReference)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub GetCacheOptionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetCacheOptionsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCacheOptionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 holds a Boolean and slot 1 holds an ExpirationDefinition. Both properties index
        ''' this array by position.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion values for the two properties below.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Prevents a failed call from reading as a plain False result, which would look
                ' like a valid answer.
                Me.RaiseExceptionIfNecessary
                ' CType of a Nothing slot to Boolean gives False, so a missing value cannot be
                ' told apart from a real False once it passes the error check.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Item() As ExpirationDefinition
            Get
                ' Throws on failure or cancellation before slot 1 is read.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is cast to ExpirationDefinition. The array needs at least two elements
                ' for this read to succeed.
                Return CType(Me.results(1),ExpirationDefinition)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateItemHistorySnapshotCompletedEventHandler(ByVal sender As Object, ByVal e As CreateItemHistorySnapshotCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CreateItemHistorySnapshotCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same two-slot layout as the report edit session arguments: a String in slot 0 and a
        ''' Warning array in slot 1.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only the outcome is validated later; nothing here checks the array's length or contents.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws on error or cancel, so a partly filled array from a failed call is never
                ' exposed.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to String. Nothing stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Warnings() As Warning()
            Get
                ' Repeats the outcome check independently of Result.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 must be a Warning array or Nothing, otherwise InvalidCastException.
                Return CType(Me.results(1),Warning())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetItemHistoryLimitCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Three slots: an Integer in slot 0, a Boolean in slot 1 and an Integer in slot 2. For
        ''' example, the array {10, True, 50} gives Result 10, IsSystem True and SystemLimit 50.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The array must have at least three elements for SystemLimit to be readable.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Error and cancel check. A failed call would otherwise read as the number 0.
                Me.RaiseExceptionIfNecessary
                ' CType of Nothing to Integer yields 0. A Long slot larger than Integer.MaxValue
                ' would throw OverflowException during the conversion.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property IsSystem() As Boolean
            Get
                ' Same guard before the Boolean slot.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is converted to Boolean. A numeric slot would convert as nonzero to True
                ' and 0 to False, and Nothing gives False.
                Return CType(Me.results(1),Boolean)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property SystemLimit() As Integer
            Get
                ' Guard again. Each of the three properties checks on its own.
                Me.RaiseExceptionIfNecessary
                ' Slot 2 is converted to Integer, so {10, True, 50} yields 50 here.
                Return CType(Me.results(2),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetItemHistoryOptionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Three slots: a Boolean in slot 0, a Boolean in slot 1 and a
        ''' ScheduleDefinitionOrReference in slot 2.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Keeps the completion array for the three positional reads below.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Without this check, a failed call would read as False, which looks like a real
                ' answer.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to Boolean, and Nothing gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property KeepExecutionSnapshots() As Boolean
            Get
                ' Checks the outcome before slot 1.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is converted to Boolean. Swapping slots 0 and 1 in the array would
                ' silently swap the two flags, because both have the same type.
                Return CType(Me.results(1),Boolean)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Item() As ScheduleDefinitionOrReference
            Get
                ' Checks the outcome before slot 2.
                Me.RaiseExceptionIfNecessary
                ' Here the ScheduleDefinitionOrReference sits in slot 2, unlike the execution
                ' options arguments, where a value of the same type sits in slot 1.
                Return CType(Me.results(2),ScheduleDefinitionOrReference)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetReportServerConfigInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single-slot array holding one String.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Same constructor contract as the others: the outcome goes to the base class and the
        ''' values stay in this array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws the recorded error, wrapped, before any value is returned.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to String, and a Nothing slot gives Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class IsSSLRequiredCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a Boolean.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the outcome for the single Boolean property below.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Keeps a failed call from reading as False.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to Boolean. Both Nothing and False give False, so only the
                ' error check separates failure from a real negative answer.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetSystemPropertiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding an array of [Property]. The brackets escape the Visual Basic keyword
        ''' so the name can be used as a type.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array for the Result property below.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As [Property]()
            Get
                ' Guard before the array read.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 must hold a [Property] array or Nothing. A wrong array type throws
                ' InvalidCastException.
                Return CType(Me.results(0),[Property]())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetUserSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same single-slot [Property] array layout as the system properties arguments.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As [Property]()
            Get
                ' Throws on error or cancel.
                Me.RaiseExceptionIfNecessary
                ' Returns the same array instance held in slot 0, so changes a caller makes to its
                ' elements are visible to anyone else reading this Result.
                Return CType(Me.results(0),[Property]())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetSystemPoliciesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a Policy array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Policy()
            Get
                ' Outcome check before the read.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is cast to a Policy array. Nothing passes through as Nothing.
                Return CType(Me.results(0),Policy())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListExtensionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding an Extension array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Extension()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is cast to an Extension array, with no conversion of its elements.
                Return CType(Me.results(0),Extension())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListExtensionTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Returns slot 0 as a String array. Nothing is returned as Nothing.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListEventsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding an array of [Event]. The brackets escape the Visual Basic Event
        ''' keyword.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As [Event]()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 must hold an [Event] array or Nothing.
                Return CType(Me.results(0),[Event]())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListJobsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a Job array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Job()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is cast to a Job array.
                Return CType(Me.results(0),Job())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListJobTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListJobActionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListJobStatesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array, the same layout as the other list arguments above.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CancelJobCompletedEventHandler(ByVal sender As Object, ByVal e As CancelJobCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CancelJobCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a Boolean.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws first, so a cancelled request reports through an exception rather than as
                ' a False result.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to Boolean, and Nothing gives False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateCacheRefreshPlanCompletedEventHandler(ByVal sender As Object, ByVal e As CreateCacheRefreshPlanCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CreateCacheRefreshPlanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to String.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetCacheRefreshPlanPropertiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The widest layout here, with six slots. Slots 0, 1, 3 and 4 hold Strings, slot 2 holds a
        ''' CacheRefreshPlanState and slot 5 holds a ParameterValue array. The array needs at least
        ''' six elements, or reading Parameters throws IndexOutOfRangeException.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the six-slot array for the properties below.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Every one of the six properties starts with this check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is converted to String.
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property LastRunStatus() As String
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is converted to String.
                Return CType(Me.results(1),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property State() As CacheRefreshPlanState
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 2 is cast to CacheRefreshPlanState.
                Return CType(Me.results(2),CacheRefreshPlanState)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property EventType() As String
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 3 is converted to String. Slots 3 and 4 are both Strings, so swapping them
                ' in the array would go unnoticed.
                Return CType(Me.results(3),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property MatchData() As String
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 4 is converted to String.
                Return CType(Me.results(4),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property Parameters() As ParameterValue()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 5 is cast to a ParameterValue array. It is the last slot this class reads.
                Return CType(Me.results(5),ParameterValue())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListCacheRefreshPlansCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a CacheRefreshPlan array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CacheRefreshPlan()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is cast to a CacheRefreshPlan array.
                Return CType(Me.results(0),CacheRefreshPlan())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetPermissionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetSystemPermissionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ListSecurityScopesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Single slot holding a String array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Stores the completion array and passes the outcome to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Outcome check. Like every property in this file, it throws instead of returning
                ' data when the call did not complete normally.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 is returned as a String array, and Nothing stays Nothing.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub EnableSubscriptionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DisableSubscriptionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub ChangeSubscriptionOwnerCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateRoleCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub EnableDataSourceCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DisableDataSourceCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub FindItemsCompletedEventHandler(ByVal sender As Object, ByVal e As FindItemsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub FireEventCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub FlushCacheCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub GenerateModelCompletedEventHandler(ByVal sender As Object, ByVal e As GenerateModelCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateScheduleCompletedEventHandler(ByVal sender As Object, ByVal e As CreateScheduleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateSubscriptionCompletedEventHandler(ByVal sender As Object, ByVal e As CreateSubscriptionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateDataDrivenSubscriptionCompletedEventHandler(ByVal sender As Object, ByVal e As CreateDataDrivenSubscriptionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteCacheRefreshPlanCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteItemCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteItemHistorySnapshotCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteRoleCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteScheduleCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub DeleteSubscriptionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateLinkedItemCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateCatalogItemCompletedEventHandler(ByVal sender As Object, ByVal e As CreateCatalogItemCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateFolderCompletedEventHandler(ByVal sender As Object, ByVal e As CreateFolderCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CreateDataSourceCompletedEventHandler(ByVal sender As Object, ByVal e As CreateDataSourceCompletedEventArgs)
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer")>  _
    Public Enum BooleanOperatorEnum
        
        '''<remarks/>
        [And]
        
        '''<remarks/>
        [Or]
    End Enum
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer")>  _
    Public Enum ConditionEnum
        
        '''<remarks/>
        Contains
        
        '''<remarks/>
        Equals
        
        '''<remarks/>
        [In]
        
        '''<remarks/>
        Between
    End Enum
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer")>  _
    Public Enum CredentialRetrievalEnum
        
        '''<remarks/>
        Prompt
        
        '''<remarks/>
        Store
        
        '''<remarks/>
        Integrated
        
        '''<remarks/>
        None
    End Enum
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer")>  _
    Public Enum DrillthroughType
        
        '''<remarks/>
        Detail
        
        '''<remarks/>
        List
    End Enum
    
End Namespace
