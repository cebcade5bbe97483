Imports KernelManageObject
Imports Xunit

Public Class HostAnswersTests

	<Fact>
	Public Sub SetTabPositionAndActionsSetUpTheHostsTab()
		Dim form As New OBJSimpleForm()
		' A fresh object lets the test check that SetTabPosition hands this same object to the
		' tab.
		form.m_objectwrp = New Object()
		Dim tab As New CLMObjectTab()

		form.SetTabPosition(tab)
		Assert.True(tab.Visible)
		Assert.Same(form.m_objectwrp, tab.ObjectWrapper)
		' Expects six option flags in this exact order, and SetTabActions then hides the tab
		' again.
		Assert.Equal(New Boolean() {True, True, True, False, False, True}, tab.Options)

		form.SetTabActions(tab)
		Assert.False(tab.Visible)
	End Sub

End Class
