''' <summary>
''' Enters the locker's monitor on construction and releases it once, on the first Exit or Dispose,
''' so a Using block holds the lock for its body.
''' </summary>
Public Class AutoCriSection
   Implements IDisposable

   Private ReadOnly _locker As Object
   Private _locked As Boolean = True


   ''' <summary>
   ''' Same flag Exit checks; setting False makes Exit and Dispose leave the monitor held.
   ''' </summary>
   Public Property AutoExit() As Boolean

      Get
         Return _locked
      End Get
      Set(ByVal value As Boolean)
         _locked = value
      End Set
   End Property

   Public Sub New(ByVal locker As Object)

      _locker = locker
      System.Threading.Monitor.Enter(_locker)

   End Sub

   Public Sub [Exit]()

      If (_locked) Then
         System.Threading.Monitor.Exit(_locker)
         _locked = False
      End If

   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose

      [Exit]()

   End Sub

End Class
