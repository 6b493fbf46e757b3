' Stand-in for the desktop client that owns the packages: the real program shows each event and the
' download progress to its owner and answers True when the owner cancels. This one writes one line per
' call to standard output and never cancels.
Namespace Global.Veltarix.Client.Instanse.Sender
	Public NotInheritable Class ClientManager
		Public Shared Function RaiseHttpEvent(action As Package.Events.EventAction, session As Package.Methods.SessionStructure) As Boolean
			Console.WriteLine("RaiseHttpEvent {0} group={1} item={2} user={3}", action, session.GroupIdentifier, session.ItemIdentifier, session.LoginUserName)
			Return False
		End Function

		Public Shared Function SetProgressBar(GroupIdentifier As Long, ItemEventUnicID As String, BytesSinceLast As Long, DetailsText As String, Total As Long, Current As Long) As Boolean
			Console.WriteLine("SetProgressBar group={0} event={1} bytes={2} {3}/{4} left: {5}", GroupIdentifier, ItemEventUnicID, BytesSinceLast, Current, Total, DetailsText)
			Return False
		End Function
	End Class
End Namespace
