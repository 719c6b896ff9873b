Imports Op = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum
Imports VelbeNor.Tests.Data

Namespace Search

    ''' <summary>
    ''' Each search runs as SQL against rows inserted here, and the test checks which computer ids
    ''' come back for the Computer target.
    ''' </summary>
    Public Class ComputerSearchTests

        <Fact>
        Public Sub Computer_SearchReturnsTheRowsItDescribes()
            ' P: probe, last contact 2020, Tool 10.10.1. Q: EDF set, contact 2024, Tool 10.9.
            ' R: has the role, never contacted, Other 11.
            Dim marker = Guid.NewGuid().ToString("N")
            ' Fresh GUIDs keep the extra field and role apart from rows left by other tests. Every
            ' search below starts from NewSearch on the shared name marker, so only p, q and r can
            ' match.
            Dim edf = Guid.NewGuid().ToString()
            Dim role = Guid.NewGuid().ToString()
            Dim p = Insert("Computers", "Name", marker, "Flags", 128, "LastContact", "2020-05-01")
            Dim q = Insert("Computers", "Name", marker, "LastContact", "2024-01-01")
            Dim r = Insert("Computers", "Name", marker)
            Insert("Software", "ComputerID", p, "Name", "Tool", "Version", "10.10.1")
            Insert("Software", "ComputerID", q, "Name", "Tool", "Version", "10.9")
            Insert("Software", "ComputerID", r, "Name", "Other", "Version", "11")
            ' Insert returns the new id, so the inner call creates the Boolean extra field first.
            ' The outer call then stores its value "1" for q alone.
            Insert("ExtraFieldData", "ID", q, "ExtraFieldId", Insert("ExtraField", "LTGuid", edf, "Name", "Backed up", "FType", 1, "Form", 1), "Value", "1")
            ' The same nesting creates a role definition with the test's GUID and gives only r
            ' that role.
            Insert("ComputerRoleDefinitions", "ComputerID", r, "RoleDefinitionID", Insert("RoleDefinitions", "RoleDetectionGuid", role), "Type", 1)
            Dim target = Enums.AbstractSearchTargets.Computer

            Dim s = NewSearch("Computer.General.Name", marker)
            Dim tool = s.RootNode.AddAnyMeetsNodeNode("Applications")
            tool.AddEvvaLinObjectComparisonNode("Computer.Applications.Name", Op.Equals, "Tool")
            tool.AddEvvaLinObjectComparisonNode("Computer.Applications.Version", Op.GreaterThan, "10.9.5")
            ' Both children sit under one AnyMeets node, so a single application row must meet
            ' both. "10.10.1" is above "10.9.5" as a version (10 beats 9 in the second part), but
            ' "10.9" is below it, and r's row is named "Other". That leaves only p.
            Assert.Equal({p}, Run(target, s))

            s = NewSearch("Computer.General.Name", marker)
            s.RootNode.AddEvvaLinObjectComparisonNode("Computer.EvvaLin.LastContactDate", Op.LessThan, "2021-01-01")
            s.RootNode.AddComparisonNode("Computer.IsProbe", EvvaLinComparer.Comparers.Equals, "true")
            ' p is the only one contacted before 2021, and it is the probe, so the And of both
            ' clauses gives p.
            Assert.Equal({p}, Run(target, s))

            s = NewSearch("Computer.General.Name", marker)
            s.RootNode.AddEvvaLinObjectComparisonNode("Computer.Edf." & edf, Op.IsFalse, "")
            ' IsFalse on the Boolean field also matches computers that have no stored value. q has
            ' "1", while p and r have no row, so the result is p and r.
            Assert.Equal({p, r}, Run(target, s))

            s = NewSearch("Computer.General.Name", marker)
            Dim either = s.RootNode.AddOrNode()
            either.AddEvvaLinObjectComparisonNode("Computer.Edf." & edf, Op.IsTrue, "")
            either.AddEvvaLinObjectComparisonNode("Computer.EvvaLin.Roles", Op.HasRole, role)
            ' Or group: q matches through its field value "1", and r matches through its role
            ' GUID.
            Assert.Equal({q, r}, Run(target, s))

            ' A role name with a backtick, with all columns: the name is the column's alias.
            s = NewSearch("Computer.General.Name", marker)
            ' Matching uses DataKey, the role's GUID. The text "Mail`s" only names the selected
            ' column, so its backtick must not break the generated SQL.
            s.RootNode.AddEvvaLinObjectComparisonNode("Computer.EvvaLin.Roles", Op.HasRole, "Mail`s").DataKey = role
            Assert.Equal({r}, Run(target, s))

            ' An empty memory slot (speed 0) does not count as the lowest speed.
            Insert("Inv_MemorySlots", "ComputerID", q, "Speed", 0)
            ' q gets two slots, 0 and 1333. Its minimum is 1333 only because the 0 slot is left
            ' out.
            Insert("Inv_MemorySlots", "ComputerID", q, "Speed", 1333)
            s = NewSearch("Computer.General.Name", marker)
            s.RootNode.AddEvvaLinObjectComparisonNode("Computer.Hardware.MemorySpeedMin", Op.Equals, "1333")
            Assert.Equal({q}, Run(target, s))
        End Sub

        <Fact>
        Public Sub UnknownKey_IsRefused()
            Dim s = NewSearch("Computer.General.Name", "x")
            s.RootNode.AddEvvaLinObjectComparisonNode("Computer.No.Such", Op.Equals, "1")
            ' A key missing from the model catalog stops SQL conversion with a plain Exception
            ' whose message names the key.
            Dim ex = Assert.Throws(Of Exception)(Function() TestDatabase.NewContext().ConvertAbstractSearchToSql(Enums.AbstractSearchTargets.Computer, s))
            Assert.Equal("Unknown Model key:Computer.No.Such", ex.Message)
        End Sub

    End Class

End Namespace
