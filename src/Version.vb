' Maps each row of the dbo.Version table to an object for LINQ to SQL, keyed by the nom column and
' carrying a version string. Both property setters skip values that have not changed. Otherwise
' they raise PropertyChanging before storing the new value and PropertyChanged after it, so a
' DataContext tracking the object sees the edit before the field changes.
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
<System.Data.Linq.Mapping.TableAttribute(Name:="dbo.Version")>  _
Public Class Version
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	''' <summary>
	''' One shared args instance with an empty property name is reused for every PropertyChanging
	''' event, because the setters never say which property is about to change.
	''' </summary>
	Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)
	
	Private _nom As String
	
	Private _version As String
	
	Public Sub New()
		MyBase.New
	End Sub
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_nom", DbType:="VarChar(40) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)>  _
	Public Property nom() As String
		Get
			Return Me._nom
		End Get
		Set
			' The static String.Equals accepts Nothing on either side, so assigning the same text,
			' or Nothing over Nothing, raises no events and leaves the object unmodified for
			' change tracking.
			If (String.Equals(Me._nom, value) = false) Then
			    Me.SendPropertyChanging()
				Me._nom = value
				Me.SendPropertyChanged("nom")
				
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_version", DbType:="VarChar(MAX) NOT NULL", CanBeNull:=false)>  _
	Public Property version() As String
		Get
			Return Me._version
		End Get
		Set
			If (String.Equals(Me._version, value) = false) Then
			    Me.SendPropertyChanging()
				Me._version = value
				Me.SendPropertyChanged("version")
				
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Protected Overridable Sub SendPropertyChanging()
		If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
					= True) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
		If ((Not (Me.PropertyChangedEvent) Is Nothing)  _
					= True) Then
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End If
	End Sub
End Class
