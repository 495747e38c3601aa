' Defines the event-argument types that carry the outcome of asynchronous web-service calls, and
' the handler delegate signatures that deliver them. The code that completes a call builds one of
' these objects from an Object array of results, any exception, a cancelled flag and the caller's
' user state, then passes it with a sender to a handler matching the delegate. The base
' AsyncCompletedEventArgs keeps the exception, cancelled flag and user state, while each class
' keeps the results array itself. Reading Result first runs the base check, which throws if the
' call failed or was cancelled, and only then converts element 0 of the array to a String.
' Handlers should therefore inspect Error and Cancelled before touching Result.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebServicePatientLookup
    
    ''' <summary>
    ''' The debugger step-through attribute makes Step Into skip this class's members, and the
    ''' designer-category attribute makes the IDE open the type as code rather than in a component
    ''' designer; neither changes behaviour at run time.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_GetLocationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw return values of the completed call; only index 0 is ever read, by Result,
        ''' so any further elements are ignored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Visible only inside the same assembly, so outside code can read these arguments but
        ''' cannot create them; no argument is checked here, so a bad results array only surfaces
        ''' when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Visual Basic requires the base constructor call to be the first statement; it stores
            ' the exception, cancelled flag and user state that back the inherited Error,
            ' Cancelled and UserState properties.
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array reference rather than a copy, so if the creator later
            ' changes an element, Result reflects the change.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws before any result is read: a TargetInvocationException wrapping Error
                ' when Error is set, otherwise an InvalidOperationException when Cancelled is
                ' True, so a failed call never yields a half-formed value.
                Me.RaiseExceptionIfNecessary
                ' Uses the Visual Basic Object-to-String conversion, so results = {"ABC"} returns
                ' "ABC", a Nothing element returns Nothing, and an array of length zero raises
                ' IndexOutOfRangeException.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_GetPatientCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Typed as Object() so every completion type here takes the same argument shape; with
        ''' results = {"x", "y"}, Result returns "x" and "y" is never seen.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Argument order is results, exception, cancelled, userState, the same order in every
        ''' class in this namespace, so a completion path can build any of them the same way.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passing cancelled = True with exception = Nothing makes Cancelled report True while
            ' Error stays Nothing.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Error is checked before Cancelled: with an exception set and cancelled True, the
                ' caller gets a TargetInvocationException whose InnerException is that exception,
                ' not an InvalidOperationException.
                Me.RaiseExceptionIfNecessary
                ' A call that succeeded but returned Nothing in slot 0 gives a Nothing Result
                ' without any exception, so callers that dereference it must test for Nothing
                ' themselves.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_GetScheduledInpatientsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Shared with whoever created the arguments; nothing in this class writes to it after
        ''' construction.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' An empty array or a Nothing array is accepted here without complaint; the failure is
        ''' deferred to the first successful read of Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState returns exactly the object passed here, which lets one handler tell apart
            ' several outstanding calls of the same operation.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' No value is cached: every read of Result repeats this check, so reading it twice
                ' after a failure throws twice.
                Me.RaiseExceptionIfNecessary
                ' A boxed non-string value is converted rather than rejected: an Integer 42 in
                ' slot 0 yields "42", and a Boolean True yields "True".
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_GetScheduledOutpatientsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Read only through Result; the base class offers no access to this array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' userState may be Nothing; the base stores it as given and this class never inspects it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' After this call the inherited Error, Cancelled and UserState are fixed for the
            ' lifetime of the object, because the base exposes them as read-only.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Handlers should test e.Error and e.Cancelled first; touching Result on a failed
                ' call throws inside the handler instead of returning a value.
                Me.RaiseExceptionIfNecessary
                ' If the results array itself is Nothing and the call neither failed nor was
                ' cancelled, indexing it raises a NullReferenceException here.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_Pmi_ListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is the only value this operation exposes; the property type fixes it as a
        ''' String.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The cancelled flag and the exception are independent inputs; nothing here stops both
        ''' being set, and the precedence in RaiseExceptionIfNecessary decides which exception a
        ''' reader sees.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' When the check throws a TargetInvocationException, the original failure is in
                ' its InnerException, so catch blocks should unwrap it rather than report the
                ' wrapper.
                Me.RaiseExceptionIfNecessary
                ' An object in slot 0 that the Visual Basic conversion cannot turn into a String,
                ' such as an arbitrary class instance, raises InvalidCastException rather than
                ' returning Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Wcp_GetRecent_DischargesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stored once by the constructor and never reassigned, so the value Result reports does
        ''' not change between reads unless the shared array is changed.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Called only from code in this assembly; handlers receive an instance already built and
        ''' cannot replace its results.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Cancellation with no error still blocks the value: Cancelled = True produces an
                ' InvalidOperationException on read even if slot 0 holds a string.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"A1"}, exception Nothing, cancelled False, so the check passes
                ' and "A1" is returned unchanged.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CCC_GetTreatmentsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' A one-slot array is enough for this type because Result reads nothing past index 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Every argument is passed straight through; no conversion happens until Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Errors surface lazily here rather than at construction, so a handler that only
                ' logs Error and never reads Result sees no exception at all.
                Me.RaiseExceptionIfNecessary
                ' The conversion returns the string itself, not a copy, so an empty string in slot
                ' 0 comes back as an empty string and is not turned into Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CISS_GetPatDets_CasenoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds whatever the completion path supplied; its length is not checked anywhere in this
        ''' class.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base keeps the exception object as given, so e.Error is the very instance passed
            ' here.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reading Result is the only point at which this class raises anything; the
                ' constructor never throws for any input.
                Me.RaiseExceptionIfNecessary
                ' With results = {Nothing}, Result is Nothing; with results = {""}, Result is an
                ' empty string, so the two cases stay distinct for callers.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetVolumeTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Private to this class; the inherited members cannot see or change it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' exception = Nothing and cancelled = False together mark a successful call, the only
            ' case in which Result returns rather than throws.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Either kind of exception from this call reaches whoever read Result; nothing
                ' inside the property catches it.
                Me.RaiseExceptionIfNecessary
                ' The Object-to-String step lets the completion path store the raw deserialized
                ' value; any conversion failure appears here as InvalidCastException.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetNoteHoldersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Index 0 of this array is the operation's single return value; any additional slots are
        ''' ignored.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' userState is opaque to this class: it is neither validated nor used, only handed to
            ' the base for the UserState property.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Because the check runs on every read, a debugger watch on Result during a failed
                ' call shows the thrown exception instead of a value.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"N"} after a normal completion gives "N"; the same array with
                ' cancelled True gives an InvalidOperationException instead.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetNoteLocationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The array reference can be shared with the creator, since the assignment in the
        ''' constructor does not clone it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base constructor must run before this class's own fields are set, as the
            ' language requires.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Cancelled alone is enough to block the value, so a caller that cancelled a call
                ' cannot read a partial result through this property.
                Me.RaiseExceptionIfNecessary
                ' A zero-length results array on an otherwise successful call raises
                ' IndexOutOfRangeException here, not at construction.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetNoteSubLocationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results for this operation; Result's check must pass before the array is
        ''' read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Having no public constructor keeps these objects tied to the completion path that builds
        ''' them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' TargetInvocationException wins over InvalidOperationException whenever Error is
                ' non-Nothing, whatever the cancelled flag says.
                Me.RaiseExceptionIfNecessary
                ' Converted on each read: with results = {7} the property returns "7" every time
                ' it is read.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetUserRightsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Not exposed directly; Result is the only route to its contents.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Instances are immutable through their public surface: Error, Cancelled, UserState
            ' and Result all lack setters.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A handler that wraps Result in Try/Catch should expect TargetInvocationException
                ' or InvalidOperationException from this line.
                Me.RaiseExceptionIfNecessary
                ' Returns Nothing rather than throwing when slot 0 is Nothing, so a Nothing result
                ' does not by itself signal failure.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetNotesAvailableCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Object() rather than String() so values of other types can be stored; the property
        ''' converts them on read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' No overload exists, so every creator must supply all four values, even when userState is
        ''' Nothing.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reads of Result from several handlers of the same event all see the same
                ' outcome, since Error and Cancelled never change after construction.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {True} returns "True", and results = {} raises
                ' IndexOutOfRangeException once the check has passed.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetNotesHistoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Set once in the constructor; nothing else in this class writes to it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' A supplied exception is kept as is; it is not wrapped until Result is read.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This line is what makes Result unusable after a failure; removing it would let a
                ' failed call return whatever sits in slot 0.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is returned without trimming or other changes, so spacing in the
                ' returned string is kept.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_MoveNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Shares the constructor's array; if the creator later writes a new value into slot 0, the
        ''' next read of Result returns that new value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' No check compares cancelled with exception; both flags are stored independently by the
        ''' base.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' For a cancelled call, the InvalidOperationException comes from this check, not
                ' from the conversion on the next line.
                Me.RaiseExceptionIfNecessary
                ' An Integer 0 in slot 0 becomes "0", not an empty string or Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_RequestNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' One array per completed call; instances are not reused across calls.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState passed here is returned unchanged to every handler that receives this
            ' object.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Failures are reported only when the value is asked for, so code that reads only
                ' UserState never throws.
                Me.RaiseExceptionIfNecessary
                ' A Nothing results array combined with a successful completion throws
                ' NullReferenceException here.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_ReturnNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The sole store for the call's return value; the base class holds only status and state.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error is exposed as stored, so a handler can read the failure directly without
            ' reading Result.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A caller that checks Error first avoids the TargetInvocationException wrapping
                ' entirely.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"R"}, cancelled False, exception Nothing, so Result returns
                ' "R".
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_PassOnNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Extra elements beyond index 0 are never read, so the array may be longer than one slot
        ''' without effect.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' All three status values go to the base in a single call and cannot be set again
            ' afterwards.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' The status check comes before the array is read, so even a malformed array never
                ' produces an indexing error on a failed call.
                Me.RaiseExceptionIfNecessary
                ' Values of other types are converted by the language's rules; a Date in slot 0
                ' yields a text date rather than an error.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_CreateNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Typed loosely as Object(); String is imposed only when Result is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Nothing here validates the exception type; any System.Exception is accepted.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Cancellation and failure both end the read here, so the return statement runs
                ' only after a clean completion.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"C"} with no error returns "C"; with an error set,
                ' TargetInvocationException is thrown and this line is never reached.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetLocalitiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the completion's return values; only Result reads it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The inherited Cancelled property reports exactly the flag given here.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A read during a failed call throws on each attempt, so callers should not poll
                ' Result in a loop expecting it to recover.
                Me.RaiseExceptionIfNecessary
                ' With results = {Nothing, "x"}, Result is Nothing; the second element is not
                ' consulted.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetLibraryLocationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Assigned by reference in the constructor and never replaced.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Visual Basic rejects a constructor that runs other statements before this base call.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' TargetInvocationException's InnerException carries the original error, so the
                ' original type is not lost by the wrapping.
                Me.RaiseExceptionIfNecessary
                ' An empty string in slot 0 is returned as an empty string; only a Nothing element
                ' yields Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_ReceiveNotesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 carries the call's String result, or Nothing when the call returned none.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The same userState object is returned by UserState, so reference comparison can
            ' match a completion to its request.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Cancelled calls surface as InvalidOperationException here, which a handler can
                ' tell apart from a wrapped call failure.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {12} converts to "12".
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Not shared with other instances unless the creator passes the same array to several of
        ''' them.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Both flags stay as given; the base does not derive Cancelled from the presence of an
            ' exception.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' No value escapes on failure: the return statement below runs only if this check
                ' throws nothing.
                Me.RaiseExceptionIfNecessary
                ' A Nothing array on success raises NullReferenceException; a one-element array
                ' always succeeds unless its element cannot be converted.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CNT_GetMaxTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' As elsewhere, only index 0 matters; the array's length is otherwise irrelevant.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' exception may be Nothing; a non-Nothing value makes every later read of Result
            ' throw.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' The thrown TargetInvocationException includes the stored Error as its
                ' InnerException, so logging should record the inner exception.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"9"} returns "9"; results = {9} also returns "9" through the
                ' conversion.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AANDE_Stats_StaticCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result storage; its contents are converted only when read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' cancelled True with exception Nothing is the only input that makes Result throw
            ' InvalidOperationException.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Every read passes through this check, so success must hold at read time, not
                ' only at construction.
                Me.RaiseExceptionIfNecessary
                ' An element the conversion cannot handle raises InvalidCastException after the
                ' status check has passed.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AANDE_Stats_10MinsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 is the single value a handler gets through Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The user state passes through untouched and is available even when the call failed.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Calling Result inside a handler for a failed call throws out of the handler
                ' unless the handler catches it.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"T"} with no failure returns "T"; results = {""} returns an
                ' empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AANDE_Stats_NowCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the call's results by reference; nothing in this class copies or clears it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Once the base stores these values they cannot change, so every read of Result for a
            ' given instance reaches the same verdict.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' When both an error and cancellation are recorded, the error takes priority and
                ' the wrapped exception is thrown.
                Me.RaiseExceptionIfNecessary
                ' Trace: results = {"S"} returns "S"; a Nothing slot 0 returns Nothing; a
                ' zero-length array raises IndexOutOfRangeException.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_GetLocationsCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_GetLocationsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_GetPatientCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_GetPatientCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_GetScheduledInpatientsCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_GetScheduledInpatientsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_GetScheduledOutpatientsCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_GetScheduledOutpatientsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetClinicsCompletedEventHandler(ByVal sender As Object, ByVal e As GetClinicsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub DBMCompletedEventHandler(ByVal sender As Object, ByVal e As DBMCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetOutpatientAppointmentsCompletedEventHandler(ByVal sender As Object, ByVal e As GetOutpatientAppointmentsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetGPsCompletedEventHandler(ByVal sender As Object, ByVal e As GetGPsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetGPDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetGPDetailsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetGPDetails2CompletedEventHandler(ByVal sender As Object, ByVal e As GetGPDetails2CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetClinicAppointmentsCompletedEventHandler(ByVal sender As Object, ByVal e As GetClinicAppointmentsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub AddAlterPatientAdmissionCompletedEventHandler(ByVal sender As Object, ByVal e As AddAlterPatientAdmissionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub DeletePatientAdmissionCompletedEventHandler(ByVal sender As Object, ByVal e As DeletePatientAdmissionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub AddAlterPatientDischargeCompletedEventHandler(ByVal sender As Object, ByVal e As AddAlterPatientDischargeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub DeletePatientDischargeCompletedEventHandler(ByVal sender As Object, ByVal e As DeletePatientDischargeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetInpatientAdmissionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetInpatientAdmissionsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetInpatientWaitingListCompletedEventHandler(ByVal sender As Object, ByVal e As GetInpatientWaitingListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetInpatientWaitingListDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetInpatientWaitingListDetailsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetOutpatientWaitingListCompletedEventHandler(ByVal sender As Object, ByVal e As GetOutpatientWaitingListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetOutpatientWaitingListDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetOutpatientWaitingListDetailsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub GetAlertsCompletedEventHandler(ByVal sender As Object, ByVal e As GetAlertsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_Pmi_ListCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_Pmi_ListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub Wcp_GetRecent_DischargesCompletedEventHandler(ByVal sender As Object, ByVal e As Wcp_GetRecent_DischargesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CCC_GetTreatmentsCompletedEventHandler(ByVal sender As Object, ByVal e As CCC_GetTreatmentsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CISS_GetPatDets_CasenoCompletedEventHandler(ByVal sender As Object, ByVal e As CISS_GetPatDets_CasenoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetVolumeTypesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetVolumeTypesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetNoteHoldersCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetNoteHoldersCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetNoteLocationsCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetNoteLocationsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetNoteSubLocationsCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetNoteSubLocationsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetUserRightsCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetUserRightsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetNotesAvailableCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetNotesAvailableCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetNotesHistoryCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetNotesHistoryCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_MoveNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_MoveNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_RequestNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_RequestNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_ReturnNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_ReturnNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_PassOnNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_PassOnNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_CreateNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_CreateNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetLocalitiesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetLocalitiesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetLibraryLocationsCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetLibraryLocationsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_ReceiveNotesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_ReceiveNotesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetTypesCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetTypesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub CNT_GetMaxTypeCompletedEventHandler(ByVal sender As Object, ByVal e As CNT_GetMaxTypeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub AANDE_Stats_StaticCompletedEventHandler(ByVal sender As Object, ByVal e As AANDE_Stats_StaticCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub AANDE_Stats_10MinsCompletedEventHandler(ByVal sender As Object, ByVal e As AANDE_Stats_10MinsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub AANDE_Stats_NowCompletedEventHandler(ByVal sender As Object, ByVal e As AANDE_Stats_NowCompletedEventArgs)
    
End Namespace
