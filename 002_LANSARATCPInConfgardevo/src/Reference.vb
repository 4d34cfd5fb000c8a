' Wraps the outcome of each asynchronous web-service operation so that a completion handler can
' read it. There is one event-args class per operation, plus a matching handler delegate that
' takes a sender and that class. Every class has the same shape: a Friend constructor passes the
' error, the cancelled flag and the caller's user state to AsyncCompletedEventArgs and keeps the
' raw result array. Result later returns element 0 of that array as a String, but only after
' RaiseExceptionIfNecessary has run, so a failed or cancelled call throws instead of yielding a
' value. The classes share no state with one another.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' DebuggerStepThrough makes the debugger step over these members, and DesignerCategory("code")
''' makes the IDE open the class as code rather than in a designer. The base class holds Error,
''' Cancelled and UserState, so this class adds only the result array.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class getAgentCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the operation's return values in slot order. Result reads only slot 0, so any further
    ''' entries are kept but never exposed. The array reference is stored, not copied, so later
    ''' writes to the same array by its creator show through Result.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend means only code in the same assembly can build one, so outside callers receive
    ''' instances through the completion event. results may be Nothing when exception is set;
    ''' nothing fails until Result is read.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base constructor must receive these before Result is read, because
        ' RaiseExceptionIfNecessary decides whether to throw from the Error and Cancelled values
        ' stored here.
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' If Error is not Nothing, this throws a TargetInvocationException with the stored
            ' error as InnerException. Otherwise, if Cancelled is True, it throws an
            ' InvalidOperationException. Error is checked first, so when both are set the caller
            ' sees the wrapped error.
            Me.RaiseExceptionIfNecessary
            ' CType on an Object element returns a String unchanged and turns Nothing into
            ' Nothing. A boxed Integer 5 becomes "5", and a type with no String conversion raises
            ' InvalidCastException. An empty array raises IndexOutOfRangeException and a Nothing
            ' array raises NullReferenceException.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class startCallCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Same layout as the getAgent class. A separate type per operation gives each completion event
    ''' its own argument class, so handlers for different operations cannot be mixed up at compile
    ''' time.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The userState given here comes back unchanged as UserState, which lets a caller with several
    ''' outstanding startCall requests match this completion to the request that started it.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Each read repeats the check and the conversion; nothing is cached. Reading Result
            ' twice on a successful call returns the same value both times, as long as the array
            ' is not changed in between.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class cdrSearchCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for cdrSearch. With results = {"x", "y"}, Result returns "x" and "y" stays
    ''' unreachable through this class.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' exception, cancelled and userState are not validated here. A Nothing exception with
    ''' cancelled = False is the only combination that lets Result return normally.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Handlers can test e.Error and e.Cancelled first to avoid the exception thrown here;
            ' reading Result without that test moves the failure into the handler.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class audioDownloadCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for audioDownload. Even here the only value exposed is a String taken from slot
    ''' 0, so any binary content would have to arrive already encoded as text in that slot.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Same contract as the other constructors: the three status arguments go to the base class and
    ''' the array is kept for Result.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' If slot 0 holds Nothing, Result returns Nothing, not an empty string, so callers
            ' that concatenate or measure the value should allow for Nothing.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class agentLoginCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for agentLogin, kept until Result is read. The array is never resized or
    ''' replaced after construction.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' A cancelled call is normally constructed with cancelled = True and no useful results, so
    ''' Result throws InvalidOperationException rather than indexing into the array.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Worked case: exception Nothing, cancelled False, results = {"OK"}. No exception is
            ' raised here, and the next line returns "OK".
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class agentStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for agentStatus, the same single-slot pattern as the other classes in this
    ''' file.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The parameter named results shadows the field, which is why the next assignment uses Me to
    ''' reach the field.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Worked case: exception set to an IOException, cancelled False. A
            ' TargetInvocationException is thrown here, and its InnerException is that
            ' IOException.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class agentLogoutCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for agentLogout. No member writes to it after construction.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Only the four arguments shown are accepted. Any extra outputs of the operation must already
    ''' be inside the results array.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Option Strict Off in this file does not affect this line, because CType is an
            ' explicit conversion; a value that cannot become a String still fails at run time.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class getPausesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for getPauses. Whatever list the operation returns reaches the handler as a
    ''' single String in slot 0, and any parsing is left to the caller.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The constructor does not touch the array, so an empty or Nothing array is accepted here and
    ''' only fails later, when Result is read.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Worked case: cancelled True and exception Nothing. This throws
            ' InvalidOperationException, and the array is never indexed.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class startPauseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for startPause, stored exactly as passed in.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend scope keeps the constructor out of the public surface, while Result and the inherited
    ''' members stay public for handlers.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' This check must come before the index on the next line; otherwise a failed call with
            ' a Nothing array would surface as NullReferenceException instead of the real error.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class endPauseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for endPause, the same pattern as startPause but a distinct type with its own
    ''' handler delegate.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The arguments are stored as given, with no defaults, so a Nothing userState simply makes
    ''' UserState Nothing.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Worked case: results = {42} with 42 boxed as Integer. Result returns "42" through
            ' CType, not an InvalidCastException.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class hangupCallCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for hangupCall, read only through Result.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The success or failure of the operation is carried entirely by exception and cancelled; the
    ''' array's content is not inspected when the object is built.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Only slot 0 is converted; a longer array is not an error and its extra elements are
            ' ignored.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class monitExtenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for monitExten, following the same single-slot String contract.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The base class exposes the status arguments through the read-only Error, Cancelled and
    ''' UserState properties; this class adds no setters.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Whichever exception the creator supplied is wrapped, not rethrown directly, so
            ' handlers that catch a specific type must inspect InnerException.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class getExtensCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for getExtens. Any list arrives as one String in slot 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' As with every class here, the constructor keeps the array rather than converting it, so the
    ''' String conversion cost is paid on each Result read.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Empty array case: results = {} with no error or cancel, so no exception is raised
            ' before this line, which then throws IndexOutOfRangeException.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class extenStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for extenStatus.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' userState may be any object, including Nothing. It is only stored and handed back, never
    ''' interpreted.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Result is read-only and performs this check on every access, so catching the
            ' exception once and reading Result again throws again.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class getQueueCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for getQueue, holding the operation's return value in slot 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The same constructor signature is repeated in every class, so a single completion routine
    ''' can build any of them from the same four values.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Worked case: results = {"", "x"}. Result returns the empty string from slot 0, which
            ' differs from the Nothing returned when slot 0 is Nothing.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class queueStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for queueStatus.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' No copy of results is made, so the caller that builds this object shares the array with it.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Both failure paths throw before any index, so the bounds of the array only matter on
            ' a successful, uncancelled call.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class cdrTariffCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for cdrTariff. Any numeric outcome is still returned as a String from slot 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Same Friend constructor contract as the other classes in this file.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' A numeric slot-0 value is turned into text by CType, so a handler that needs a
            ' number must parse the returned String itself.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class listTrunkCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for listTrunk, another list operation whose output reaches the handler as one
    ''' String.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The constructor keeps the array whether or not the call succeeded. Only Result decides
    ''' whether it is read.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' On failure nothing from the array is returned, even if the creator placed a partial
            ' value in slot 0.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class startCalluraCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for startCallura, a type separate from startCall's even though both hold the
    ''' same data shape.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Mixing up this class with startCallCompletedEventArgs fails at compile time, because each
    ''' handler delegate names its own argument type.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Slot 0 only. Returns Nothing when that slot is Nothing, and throws when the array
            ' has no slots.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class listURACompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for listURA.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Same four-argument contract as the other classes. The array may be Nothing on failure.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws TargetInvocationException for a stored error, or InvalidOperationException
            ' for a cancellation, before slot 0 is touched.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Class cdrURACompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result array for cdrURA, the last of the per-operation classes here, each paired with a
    ''' handler delegate of the same prefix.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Once this returns, the array and status are fixed for the object's lifetime, because no
    ''' member changes them.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' A String in slot 0 is returned as is; any other value goes through CType's run-time
            ' conversion.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class



'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub getAgentCompletedEventHandler(ByVal sender As Object, ByVal e As getAgentCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub startCallCompletedEventHandler(ByVal sender As Object, ByVal e As startCallCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub cdrSearchCompletedEventHandler(ByVal sender As Object, ByVal e As cdrSearchCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub audioDownloadCompletedEventHandler(ByVal sender As Object, ByVal e As audioDownloadCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub agentLoginCompletedEventHandler(ByVal sender As Object, ByVal e As agentLoginCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub agentStatusCompletedEventHandler(ByVal sender As Object, ByVal e As agentStatusCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub agentLogoutCompletedEventHandler(ByVal sender As Object, ByVal e As agentLogoutCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub getPausesCompletedEventHandler(ByVal sender As Object, ByVal e As getPausesCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub startPauseCompletedEventHandler(ByVal sender As Object, ByVal e As startPauseCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub endPauseCompletedEventHandler(ByVal sender As Object, ByVal e As endPauseCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub hangupCallCompletedEventHandler(ByVal sender As Object, ByVal e As hangupCallCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub monitExtenCompletedEventHandler(ByVal sender As Object, ByVal e As monitExtenCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub getExtensCompletedEventHandler(ByVal sender As Object, ByVal e As getExtensCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub extenStatusCompletedEventHandler(ByVal sender As Object, ByVal e As extenStatusCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub getQueueCompletedEventHandler(ByVal sender As Object, ByVal e As getQueueCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub queueStatusCompletedEventHandler(ByVal sender As Object, ByVal e As queueStatusCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub cdrTariffCompletedEventHandler(ByVal sender As Object, ByVal e As cdrTariffCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub listTrunkCompletedEventHandler(ByVal sender As Object, ByVal e As listTrunkCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub startCalluraCompletedEventHandler(ByVal sender As Object, ByVal e As startCalluraCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub listURACompletedEventHandler(ByVal sender As Object, ByVal e As listURACompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149")>  _
Public Delegate Sub cdrURACompletedEventHandler(ByVal sender As Object, ByVal e As cdrURACompletedEventArgs)
