' Defines the WPF application class with an Info property that describes the executing assembly,
' built anew on every read.
Namespace Publishing5
	Friend Class Application
		Inherits System.Windows.Application

		Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
			<DebuggerHidden()>
			Get
				Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
			End Get
		End Property

	End Class
End Namespace
