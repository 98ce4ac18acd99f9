Namespace FB_WS

    ''' <summary>
    ''' Completion data of the asynchronous What_Is_My_IP call. It keeps the array of values the
    ''' call returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class What_Is_My_IPCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The call's return values. Only the first, the IP text, is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly creates it. Exception, cancel flag and user state
        ''' go to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The IP text the service returned.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' Throws when the call failed or was cancelled, so results is never read in those
                ' cases, where it may hold nothing.
                Me.RaiseExceptionIfNecessary
                ' The first return value cast to String.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub What_Is_My_IPCompletedEventHandler(ByVal sender As Object, ByVal e As What_Is_My_IPCompletedEventArgs)
    
    ''' <summary>
    ''' The start report returns no value, so its completion uses the base event args with no
    ''' Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub Report_on_Manager_StartCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Like the start report, the exit report has no result to carry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub Report_on_Manager_ExitCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
