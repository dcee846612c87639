' Gives the project typed, lazily made access to the running WPF application, the computer, the
' user, the log and one default instance of each window class. Each service comes from a
' ThreadSafeObjectProvider field, which builds its object on the first request and keeps it for
' later calls. A window property returns its stored instance or builds one through a guarded
' factory. Setting that property to Nothing only clears the stored reference, so the next read
' builds a fresh window. A thread-local table of types under construction stops a window
' constructor from reaching its own property.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace My

    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName(), _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend Module MyWpfExtension
        ''' <summary>
        ''' The library's provider keeps a separate instance per thread, so two threads reading
        ''' Computer or Windows get different objects. Window instances cached in MyWindows are
        ''' therefore per thread as well.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application. 
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' The cast expects Application.Current to be this project's Application class. If
                ' it is another type, CType throws InvalidCastException; with no running
                ' application the result is Nothing.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log. 
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Holds one default instance of each Window type in the project, created and dropped
        ''' through the two methods below.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Thread-local, so constructions on different threads never see each other's entries.
            ''' It stays Nothing on a thread until that thread first builds a window, and its keys
            ''' are window types with no values.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns the given instance unchanged when there is one, otherwise constructs a T.
            ''' The caller stores the result back into its field, so the field is assigned only
            ''' after the constructor has finished.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' While T is being constructed its field is still Nothing, so a
                        ' constructor that reads its own My.Windows property comes back here. For
                        ' example, MainWindow's constructor reading My.Windows.MainWindow finds
                        ' MainWindow in the table and gets this exception instead of endless
                        ' recursion.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Hashtable.Add throws on a duplicate key, but the check above has already
                    ' excluded one for this type.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the mark even when the constructor throws, so a failed
                        ' construction does not block later attempts for that type.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Clears the caller's field through ByRef. The window object itself is neither closed
            ''' nor otherwise touched here, and the next getter call creates a new instance.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides forward to Object's behaviour unchanged; the attribute hides them
            ''' from editor member lists.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Shadows Object.GetType with a Friend overload that returns the MyWindows type. That
            ''' matches what the base method would return for this sealed class.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            
            ''' <summary>
            ''' The getter creates the window on demand through Create__Instance__. The setter
            ''' accepts only Nothing, which drops the cached window.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Assigning back is what caches the new window; the field stays Nothing until
                    ' the constructor returns.
                    Me.m_MainWindow = Create__Instance__(Of MainWindow)(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As MainWindow)
                    ' Setting Nothing when the field is already Nothing, or assigning the current
                    ' instance back, returns here without change.
                    If value Is Me.m_MainWindow Then Return
                    ' Any other window, even one of the same type, is rejected, so the cache holds
                    ' only instances made by the getter.
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of MainWindow)(Me.m_MainWindow)
                End Set
            End Property
            ''' <summary>
            ''' Public but hidden from editor lists. Writing it directly bypasses both the setter's
            ''' Nothing-only rule and the getter's reentrancy guard.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            
            ''' <summary>
            ''' This property and the three after it repeat the MainWindow pattern, each with its
            ''' own backing field.
            ''' </summary>
            Public Property wndConnection() As wndConnection
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_wndConnection = Create__Instance__(Of wndConnection)(Me.m_wndConnection)
                    Return Me.m_wndConnection
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndConnection)
                    If value Is Me.m_wndConnection Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of wndConnection)(Me.m_wndConnection)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndConnection As wndConnection

            
            Public Property wndFactorySettings() As wndFactorySettings
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_wndFactorySettings = Create__Instance__(Of wndFactorySettings)(Me.m_wndFactorySettings)
                    Return Me.m_wndFactorySettings
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndFactorySettings)
                    If value Is Me.m_wndFactorySettings Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of wndFactorySettings)(Me.m_wndFactorySettings)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndFactorySettings As wndFactorySettings

            
            Public Property wndMaxIVtoShow() As wndMaxIVtoShow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_wndMaxIVtoShow = Create__Instance__(Of wndMaxIVtoShow)(Me.m_wndMaxIVtoShow)
                    Return Me.m_wndMaxIVtoShow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndMaxIVtoShow)
                    If value Is Me.m_wndMaxIVtoShow Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of wndMaxIVtoShow)(Me.m_wndMaxIVtoShow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndMaxIVtoShow As wndMaxIVtoShow

            
            Public Property wndSetupTimeStudy() As wndSetupTimeStudy
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_wndSetupTimeStudy = Create__Instance__(Of wndSetupTimeStudy)(Me.m_wndSetupTimeStudy)
                    Return Me.m_wndSetupTimeStudy
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndSetupTimeStudy)
                    If value Is Me.m_wndSetupTimeStudy Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of wndSetupTimeStudy)(Me.m_wndSetupTimeStudy)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndSetupTimeStudy As wndSetupTimeStudy
        End Class
    End Module
End Namespace
