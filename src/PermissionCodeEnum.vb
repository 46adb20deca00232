Imports System.ComponentModel
''' <summary>
''' Lists every permission a user or group can be granted, one member per permission. No member has
''' an explicit value, so each takes its position as an Integer starting at 0. For example, Jobs is
''' 0, Jobs_AddJobs is 1, Contacts is 103, SystemSetup is 308 and
''' InspectionsManagement_DeleteInspection is 388. Inserting, removing or reordering a member shifts
''' the value of every member after it, so any value kept as a number elsewhere would then name a
''' different permission.
''' </summary>
Public Enum PermissionCodeEnum
    ''' <summary>
    ''' Group headings such as Jobs carry a Description but no PermissionResponse, so they name no
    ''' request kind. Some members with no children, such as those under Messages and Documents,
    ''' also carry none.
    ''' </summary>
    <Description("Jobs")>
    Jobs
    ''' <summary>
    ''' Jobs_AddJobs (1), Jobs_AddDefectJobs (2) and Jobs_AddNewSubJob (3) answer Access. Creating
    ''' contacts (105), service providers (186) and job, defect or variation activities (23 to 25)
    ''' answers Create. The word Add in a name does not tell you the request kind, so read it from
    ''' each member's own attribute.
    ''' </summary>
    <Description("Create Jobs"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_AddJobs
    ''' <summary>
    ''' Each Description is a System.ComponentModel.DescriptionAttribute on the enum field. Its text
    ''' is reached by reflection on the field that a member names, for example Jobs_AddDefectJobs at
    ''' value 2. The text is not part of the value, nor of the name that ToString returns.
    ''' </summary>
    <Description("Create Defect Jobs"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_AddDefectJobs
    ''' <summary>
    ''' Jobs_AddNewSubJob (3), Jobs_EditJobs_EditJobDetails_AddExistingSubJob (7) and
    ''' Jobs_EditJobs_SubJobs_Unlink (83) are the three sub-job members. They all answer Access, but
    ''' they sit in three different subtrees.
    ''' </summary>
    <Description("Create Sub-Jobs"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_AddNewSubJob
    ''' <summary>
    ''' Jobs_EditJobs is value 4 and is a heading with no request kind. Every member from 5 to 83
    ''' begins with its name, so its whole subtree is contiguous, ending with
    ''' Jobs_EditJobs_SubJobs_Unlink. The next member, Jobs_DatabuildInformation at 84, is its
    ''' sibling under Jobs.
    ''' </summary>
    <Description("Edit Jobs, Defects and Variations")>
    Jobs_EditJobs
    ''' <summary>
    ''' Jobs_EditJobs_EditJobDetails (5) heads values 6 to 11. Five of those six children answer
    ''' Set. The sixth, AddExistingSubJob at 7, answers Access instead, so a loop that assumes every
    ''' child of this heading answers Set would misread it.
    ''' </summary>
    <Description("Edit Job Details")>
    Jobs_EditJobs_EditJobDetails
    <Description("Change Contract No"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditJobDetails_EditContactNo
    <Description("Add Existing Job as Sub-Job"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_EditJobs_EditJobDetails_AddExistingSubJob
    <Description("Change Start Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditJobDetails_EditStartDate
    <Description("Change Status"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditJobDetails_EditStatus
    <Description("Change Client"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditJobDetails_EditClient
    <Description("Change Contract Date Details"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditJobDetails_EditContractDateDetails
    ''' <summary>
    ''' Jobs_EditJobs_EditJobCalendar (12) and Jobs_EditJobs_ResetJobBaseline (13) answer Edit. Ten
    ''' members in this enum answer Edit: these two, affected variation activities (20), the two
    ''' predecessor and successor members (59 and 179), the two custom field members under contact
    ''' editing (134 and 149) and the three stored search filter criteria members (265, 272 and
    ''' 279).
    ''' </summary>
    <Description("Edit Job Calendar"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Jobs_EditJobs_EditJobCalendar
    <Description("Reset Job Baseline"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Jobs_EditJobs_ResetJobBaseline
    ''' <summary>
    ''' Jobs_EditJobs_Variations (14) heads values 15 to 21, and its children do not share a request
    ''' kind. Members 15 and 19 answer Set, 16 answers a raw 33, its own children 17 and 18 answer a
    ''' raw 37, 20 answers Edit and 21 answers Access.
    ''' </summary>
    <Description("Variations")>
    Jobs_EditJobs_Variations
    <Description("Edit Variation Reference Number"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_Variations_EditVariationReference
    ''' <summary>
    ''' The request kind is a raw integer cast to PermissionRequestEnum rather than a named member.
    ''' The compiler accepts any integer in this cast and does not check it against the members. If
    ''' PermissionRequestEnum is renumbered, what this permission answers changes without any build
    ''' error.
    ''' </summary>
    <Description("Create and Edit Variations"), PermissionResponse(CType(33, Foundation.PermissionRequestEnum))>
    Jobs_EditJobs_Variations_AddEditVariations
    ''' <summary>
    ''' Online and Offline each answer 37 while their parent answers 33. A child does not take its
    ''' parent's request kind; each member's attribute stands alone.
    ''' </summary>
    <Description("Online"), PermissionResponse(CType(37, Foundation.PermissionRequestEnum))>
    Jobs_EditJobs_Variations_AddEditVariations_Online
    ''' <summary>
    ''' Jobs_EditJobs_Variations_AddEditVariations_Offline is value 18. Online (17) and Offline (18)
    ''' are the only grandchildren under variations. The next member, EditVariationApproval at 19,
    ''' steps back up to the level of their parent at 16.
    ''' </summary>
    <Description("Offline"), PermissionResponse(CType(37, Foundation.PermissionRequestEnum))>
    Jobs_EditJobs_Variations_AddEditVariations_Offline
    ''' <summary>
    ''' Changing the approval of one variation (19) answers Set. Changing it for a selection of
    ''' variations, ChangeSelectedVariationsApprovalState at 21, answers Access, so the two differ
    ''' in request kind as well as in member.
    ''' </summary>
    <Description("Change Variation Approval State"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_Variations_EditVariationApproval
    ''' <summary>
    ''' EditVariationAffectedActivities (20) is the only member under the variations heading that
    ''' answers Edit.
    ''' </summary>
    <Description("Add and Remove Variation Affected Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Jobs_EditJobs_Variations_EditVariationAffectedActivities
    <Description("Change Selected Variations Approval State"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_EditJobs_Variations_ChangeSelectedVariationsApprovalState
    ''' <summary>
    ''' Jobs_EditJobs_AddActivities (22) is a heading over three Create members, 23 to 25, in the
    ''' order job, defect, variation. The delete counterparts under Jobs_RemoveJobs_RemoveActivities
    ''' (96 to 98) keep the same order and answer Delete. Each member in one list is 73 below its
    ''' counterpart in the other, for example 24 plus 73 is 97.
    ''' </summary>
    <Description("Add Activities")>
    Jobs_EditJobs_AddActivities
    <Description("Add Job Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_AddActivities_AddJobActivities
    <Description("Add Defect Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_AddActivities_AddDefectActivities
    <Description("Add Variation Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_AddActivities_AddVariationActivities
    ''' <summary>
    ''' Jobs_EditJobs_Stoppages (26) heads 27 to 30. RequestStoppage (27), AddClaimableStoppage (29)
    ''' and AddNonReportableStoppage (30) answer Create. EnableStoppageRequestNotification (28)
    ''' carries no PermissionResponse, so reading that attribute from its field finds nothing.
    ''' </summary>
    <Description("Stoppages")>
    Jobs_EditJobs_Stoppages
    <Description("Request Stoppage"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_Stoppages_RequestStoppage
    ''' <summary>
    ''' EnableStoppageRequestNotification (28) is a leaf. The on hold, defect request and client
    ''' portal message notification members each have CheckMyJobs and CheckAllJobs children, but
    ''' this one has none.
    ''' </summary>
    <Description("Enable Stoppage Request Notification")>
    Jobs_EditJobs_Stoppages_EnableStoppageRequestNotification
    <Description("Add Claimable Stoppage"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_Stoppages_AddClaimableStoppage
    <Description("Add Non-Reportable Stoppage"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_EditJobs_Stoppages_AddNonReportableStoppage
    ''' <summary>
    ''' Jobs_EditJobs_OnHold is value 31, and its subtree runs from 31 to 36. None of those six
    ''' members carries a PermissionResponse. The two Check members at 34 and 35 are grandchildren
    ''' under EnableOnHoldNotification at 33.
    ''' </summary>
    <Description("On Hold")>
    Jobs_EditJobs_OnHold
    <Description("View On Hold Screen")>
    Jobs_EditJobs_OnHold_ViewOnHoldScreen
    <Description("Enable On Hold Notification")>
    Jobs_EditJobs_OnHold_EnableOnHoldNotification
    ''' <summary>
    ''' CheckMyJobs and CheckAllJobs also appear under the defect request and client portal message
    ''' notification parents. The suffix alone does not say which notification it belongs to, and
    ''' none of these members carries a PermissionResponse.
    ''' </summary>
    <Description("Check My Jobs")>
    Jobs_EditJobs_OnHold_EnableOnHoldNotification_CheckMyJobs
    ''' <summary>
    ''' The three CheckAllJobs members sit at 35, 303 and 306, each one value above its CheckMyJobs
    ''' sibling at 34, 302 and 305. The members of each pair are adjacent, but the pairs are far
    ''' apart, so any one of them must be reached through its full member name.
    ''' </summary>
    <Description("Check All Jobs")>
    Jobs_EditJobs_OnHold_EnableOnHoldNotification_CheckAllJobs
    ''' <summary>
    ''' Jobs_EditJobs_OnHold_ResumeJob (36) returns to the OnHold level after the notification
    ''' subtree. Here each heading is followed by its whole subtree before its next sibling, so the
    ''' member just before a sibling may be a grandchild rather than another sibling.
    ''' </summary>
    <Description("Resume Job")>
    Jobs_EditJobs_OnHold_ResumeJob
    ''' <summary>
    ''' Jobs_EditJobs_EditActivities (37) heads values 38 to 80 in two branches. Job and variation
    ''' activities sit at 38 with children 39 to 62, and defect activities sit at 63 with children
    ''' 64 to 80. Neither branch heading carries a request kind.
    ''' </summary>
    <Description("Edit Activities")>
    Jobs_EditJobs_EditActivities
    ''' <summary>
    ''' Descriptions repeat across branches. "Change User", "Move Activities" and "Un-Complete
    ''' Activity" each appear under job and variation activities, defect activities and contact
    ''' activities. A description identifies a permission only together with its parent, and lookups
    ''' by description alone can return the wrong member.
    ''' </summary>
    <Description("Edit Job and Variation Activities")>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities
    ''' <summary>
    ''' This branch has 24 children, 39 to 62, starting with EditOffset at 39. Of these, 21 answer
    ''' Set, EditPredecessorsSuccessors at 59 answers Edit, CarbonCopyOtherActivities at 62 answers
    ''' Access, and Resequence at 61 carries none.
    ''' </summary>
    <Description("Change Offset"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditOffset
    <Description("Change Duration"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditDuration
    <Description("Change Milestone"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditMilestone
    <Description("Change Auto Carbon Copy Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditAutoCarbonCopyActivities
    <Description("Change the Activity's Description"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditFreeTextOverride
    <Description("Change the Master-Sub Bulk Changeable flag"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditMasterSubBulkChangeable
    <Description("Change Service Provider for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditOtherServiceProvider
    ''' <summary>
    ''' AssignServiceProviderFromADifferentRegion is 46 here, directly after
    ''' EditOtherServiceProvider. In the defect branch it is 71, where it follows
    ''' EditOtherBookedStart. Matching suffixes are not in the same order in every branch, so a
    ''' member's distance from its heading cannot be used to find its counterpart.
    ''' </summary>
    <Description("Assign Service Provider from a Different Region"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_AssignServiceProviderFromADifferentRegion
    <Description("Change User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditUser
    <Description("Change Forecasted Start Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditForecastedStart
    <Description("Change Forecasted Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditForecastedCompletion
    <Description("Change Booked Completion Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditOtherBookedCompletion
    <Description("Change Booked Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditOtherBookedStart
    <Description("Change Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditOtherStart
    <Description("Change Reforecast Baseline (RFB) flag"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditReforecastBaseline
    ''' <summary>
    ''' There are three Uncomplete members, 54, 73 and 174, one under each activity branch, and all
    ''' answer Set. The bulk form, BulkActions_UncompleteSelectedActivities, is 371.
    ''' </summary>
    <Description("Un-Complete Activity"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_Uncomplete
    <Description("Complete Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_OtherComplete
    <Description("N/A Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_OtherNA
    <Description("Select any date as Activity Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditCompletionDate
    ''' <summary>
    ''' EditSequence (58) carries the description Move Activities and answers Set. So do its
    ''' counterparts at 77 under defect activities and 178 under contact activities.
    ''' </summary>
    <Description("Move Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditSequence
    <Description("Change Predecessors and Successors"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditPredecessorsSuccessors
    <Description("Change Linked WorkChain Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_EditWorkChainActivities
    ''' <summary>
    ''' Resequence (61) is the only child of this branch without a PermissionResponse. The defect
    ''' branch has no member with this suffix either.
    ''' </summary>
    <Description("Re-Sequence Activities")>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_Resequence
    ''' <summary>
    ''' CarbonCopyOtherActivities (62) answers Access and closes the job and variation branch. Its
    ''' contact activity counterpart at 181 also answers Access and is the last member under
    ''' Contacts.
    ''' </summary>
    <Description("Carbon Copy Activities For Other Users"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_EditJobs_EditActivities_EditJobVariationActivities_CarbonCopyOtherActivities
    ''' <summary>
    ''' Defect activities repeat most suffixes of job and variation activities with the same request
    ''' kinds. They have no offset, duration, milestone, predecessor or work chain members, but add
    ''' the three bulk change members.
    ''' </summary>
    <Description("Edit Defect Activities")>
    Jobs_EditJobs_EditActivities_EditDefectActivities
    ''' <summary>
    ''' The request kind is the raw integer 416 cast to PermissionRequestEnum. It is checked against
    ''' no member, so it changes meaning if that enum is renumbered.
    ''' </summary>
    <Description("Edit Defect Information"), PermissionResponse(CType(416, Foundation.PermissionRequestEnum))>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditDefect
    ''' <summary>
    ''' In the defect branch the children run from 64 to 80. EditDefect at 64, with its raw value,
    ''' has no counterpart in the job and variation branch. EditOtherServiceProvider at 65 starts
    ''' the suffixes the two branches share.
    ''' </summary>
    <Description("Change Service Provider for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditOtherServiceProvider
    <Description("Change User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditUser
    <Description("Change Forecasted Start Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditForecastedStart
    <Description("Change Forecasted Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditForecastedCompletion
    <Description("Change Booked Completion Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditOtherBookedCompletion
    <Description("Change Booked Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditOtherBookedStart
    <Description("Assign Service Provider from a Different Region"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_AssignServiceProviderFromADifferentRegion
    <Description("Change Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditOtherStart
    ''' <summary>
    ''' Defect Uncomplete (73), OtherComplete (74) and OtherNA (75) answer Set, the same kinds as
    ''' their job and variation counterparts at 54, 55 and 56. Each of these three is 19 values
    ''' higher than its counterpart.
    ''' </summary>
    <Description("Un-Complete Activity"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_Uncomplete
    <Description("Complete Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_OtherComplete
    <Description("N/A Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_OtherNA
    <Description("Select any date as Activity Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditCompletionDate
    <Description("Move Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_EditSequence
    ''' <summary>
    ''' The three bulk change members, 78 to 80, answer Set, while the BulkActions members 369 to
    ''' 371 answer Access. BulkChangeDefectCategory at 80 is the last member under
    ''' Jobs_EditJobs_EditActivities.
    ''' </summary>
    <Description("Bulk Change Defect Service Type"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_BulkChangeDefectServiceType
    <Description("Bulk Change Defect Location"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_BulkChangeDefectLocation
    <Description("Bulk Change Defect Category"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Jobs_EditJobs_EditActivities_EditDefectActivities_BulkChangeDefectCategory
    ''' <summary>
    ''' Jobs_EditJobs_AddWorkflowTemplate (81) shares its description and its Access request kind
    ''' with the AppendWorkflows members under contact editing (139 and 154). Its suffix, however,
    ''' is AddWorkflowTemplate rather than AppendWorkflows.
    ''' </summary>
    <Description("Append a Workflow Template"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_EditJobs_AddWorkflowTemplate
    ''' <summary>
    ''' Jobs_EditJobs_SubJobs (82) has a single child, Unlink at 83. Unlink answers Access and is
    ''' the last member whose name begins with Jobs_EditJobs.
    ''' </summary>
    <Description("Sub-Jobs")>
    Jobs_EditJobs_SubJobs
    <Description("Unlink Sub-Jobs"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Jobs_EditJobs_SubJobs_Unlink
    ''' <summary>
    ''' Jobs_DatabuildInformation (84) heads 85 to 92, and its eight children use five request
    ''' kinds. Set is at 85 and 88, Get at 86, View at 87, 89 and 90, Create at 91 and Delete at 92.
    ''' </summary>
    <Description("Databuild Information")>
    Jobs_DatabuildInformation
    ''' <summary>
    ''' The words here are joined with ChrW(160), the no-break space, rather than ordinary spaces. A
    ''' wrapping label therefore keeps "Change Orders Ok To Pay" together. A text search for the
    ''' same words with ordinary spaces will not match this description.
    ''' </summary>
    <Description("Change" & ChrW(160) & "Orders" & ChrW(160) & "Ok" & ChrW(160) & "To" & ChrW(160) & "Pay & % Authorised to Pay"), PermissionResponse(Foundation.PermissionRequestEnum.[Set])>
    Jobs_DatabuildInformation_OrdersEditOkToPayAndPercentAuthirisedToPay
    ''' <summary>
    ''' This is the only member that answers Get. The other viewing permissions in this group answer
    ''' View.
    ''' </summary>
    <Description("View Order Values"), PermissionResponse(Foundation.PermissionRequestEnum.Get)>
    Jobs_DatabuildInformation_OrdersViewValues
    <Description("View Claim Schedules"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Jobs_DatabuildInformation_ViewClaimSchedules
    ''' <summary>
    ''' The brackets around Set escape a Visual Basic keyword. PermissionRequestEnum.[Set] here and
    ''' the unbracketed PermissionRequestEnum.Set used elsewhere name the same member, so both
    ''' spellings give the same request kind.
    ''' </summary>
    <Description("Edit Job Databuild Code"), PermissionResponse(Foundation.PermissionRequestEnum.[Set])>
    Jobs_DatabuildInformation_EditJobDatabuildCode
    <Description("View Orders Overview"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Jobs_DatabuildInformation_ViewOrdersOverview
    ''' <summary>
    ''' ViewOtherUsersOrdersOverview (90) answers View, like ViewOrdersOverview at 89. The two
    ''' differ only by member, so code that must tell a user's own orders from other users' orders
    ''' has to test the member, not the request kind.
    ''' </summary>
    <Description("View Other Users Orders Overview"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Jobs_DatabuildInformation_ViewOtherUsersOrdersOverview
    <Description("Send Documents To Databuild UDF"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Jobs_DatabuildInformation_SendDocumentToDatabuildUDF
    ''' <summary>
    ''' SendDocumentToDatabuildUDF (91) answers Create and RemoveDocumentFromDatabuildUDF (92)
    ''' answers Delete. Value 92 is the last child of Jobs_DatabuildInformation.
    ''' </summary>
    <Description("Remove Documents from Databuild UDF"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_DatabuildInformation_RemoveDocumentFromDatabuildUDF
    ''' <summary>
    ''' Jobs_RemoveJobs (93) heads 94 to 99. Every member in that range answers Delete except the
    ''' heading RemoveActivities at 95, which carries none.
    ''' </summary>
    <Description("Delete Jobs, Activities and Variations")>
    Jobs_RemoveJobs
    <Description("Delete Job"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_RemoveJobs_RemoveJob
    <Description("Delete Activities")>
    Jobs_RemoveJobs_RemoveActivities
    <Description("Delete Job Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_RemoveJobs_RemoveActivities_RemoveJobActivities
    <Description("Delete Defect Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_RemoveJobs_RemoveActivities_RemoveDefectActivities
    <Description("Delete Variation Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_RemoveJobs_RemoveActivities_RemoveVariationActivities
    <Description("Delete Variations"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Jobs_RemoveJobs_RemoveVariations
    ''' <summary>
    ''' Jobs_ChangeUsersByJobControl (100) answers View. The similarly named
    ''' SystemSetup_Users_ChangeUsersGlobally at 323 answers Access, so the two do not share a
    ''' request kind even though both descriptions begin with Change Users.
    ''' </summary>
    <Description("Change Users by Job Control"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Jobs_ChangeUsersByJobControl
    <Description("View Other User's Jobs"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Jobs_ViewOtherUserJob
    ''' <summary>
    ''' Jobs_ViewOtherToDo (102) is the last member under Jobs and carries no PermissionResponse.
    ''' Its neighbour Jobs_ViewOtherUserJob (101) answers View.
    ''' </summary>
    <Description("View Other User's ToDo Activities")>
    Jobs_ViewOtherToDo
    ''' <summary>
    ''' Contacts is value 103, and every member from 104 to 181 begins with Contacts_. Its direct
    ''' children mix action members that answer a request kind, such as AccessContactControl (104,
    ''' Access) and AddContacts (105, Create), with headings that answer none.
    ''' </summary>
    <Description("Contacts")>
    Contacts
    <Description("Access Contact Control"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Contacts_AccessContactControl
    <Description("Add Contacts"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Contacts_AddContacts
    ''' <summary>
    ''' Contacts_ExportPeopleToCsv (106) answers Access. It shares no name prefix with
    ''' ExportGridToExcelFuncionality at 372, which carries no PermissionResponse.
    ''' </summary>
    <Description("Export People to CSV"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Contacts_ExportPeopleToCsv
    ''' <summary>
    ''' Contacts_ViewContacts (107) has two children, OtherSalespersons at 108 and NoSalespersons at
    ''' 109, and both answer View. Viewing has no OwnSalesperson branch, although Contacts_Delete
    ''' does.
    ''' </summary>
    <Description("View Contacts")>
    Contacts_ViewContacts
    <Description("Other Salespersons"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Contacts_ViewContacts_OtherSalespersons
    <Description("No Salesperson"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    Contacts_ViewContacts_NoSalespersons
    ''' <summary>
    ''' The request kind is the raw integer 24 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("View Job EOI"), PermissionResponse(CType(24, Foundation.PermissionRequestEnum))>
    Contacts_ViewJobEoi
    ''' <summary>
    ''' Contacts_Delete has three parallel branches with the same three children, all answering
    ''' Delete. The branch suffix is NoSalesperson here but NoSalespersons under
    ''' Contacts_EditContacts and Contacts_ViewContacts. One branch's member names cannot be built
    ''' from another's by swapping a word.
    ''' </summary>
    <Description("Delete")>
    Contacts_Delete
    ''' <summary>
    ''' The three delete branches start at 112, 116 and 120, four values apart. In each branch,
    ''' Contacts, Workflows and Activities are the heading plus 1, 2 and 3. For example,
    ''' Contacts_Delete_NoSalesperson_Workflows is 116 plus 2, which is 118.
    ''' </summary>
    <Description("For Other Salespersons")>
    Contacts_Delete_OtherSalespersons
    <Description("Delete Contacts"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OtherSalespersons_Contacts
    <Description("Delete Contact Workflows"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OtherSalespersons_Workflows
    <Description("Delete Contact Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OtherSalespersons_Activities
    <Description("For No Salesperson")>
    Contacts_Delete_NoSalesperson
    <Description("Delete Contacts"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_NoSalesperson_Contacts
    <Description("Delete Contact Workflows"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_NoSalesperson_Workflows
    <Description("Delete Contact Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_NoSalesperson_Activities
    ''' <summary>
    ''' Contacts_Delete_OwnSalesperson (120) is the only Own branch in Contacts, and its description
    ''' reads For Own Contacts. Its children 121 to 123 end the Contacts_Delete subtree.
    ''' </summary>
    <Description("For Own Contacts")>
    Contacts_Delete_OwnSalesperson
    <Description("Delete Contacts"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OwnSalesperson_Contacts
    <Description("Delete Contact Workflows"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OwnSalesperson_Workflows
    <Description("Delete Contact Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    Contacts_Delete_OwnSalesperson_Activities
    ''' <summary>
    ''' Contacts_EditContacts (124) heads 125 to 154 in two branches of fifteen members each,
    ''' starting at 125 and 140. Each member in the second branch is its counterpart in the first
    ''' plus 15.
    ''' </summary>
    <Description("Edit Contacts")>
    Contacts_EditContacts
    ''' <summary>
    ''' The OtherSalespersons and NoSalespersons branches carry identical child suffixes,
    ''' descriptions and request kinds. They stay alike only if both are edited together.
    ''' </summary>
    <Description("For Other Salespersons")>
    Contacts_EditContacts_OtherSalespersons
    ''' <summary>
    ''' Details (126), EditSalesPerson (127) and EditReferralSource (128) answer Set. In both
    ''' branches they come before the ContactProfile heading, which is at 129 here.
    ''' </summary>
    <Description("Edit Contact Details"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_OtherSalespersons_Details
    <Description("Edit Salesperson"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_OtherSalespersons_EditSalesPerson
    <Description("Edit Referral Source"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_OtherSalespersons_EditReferralSource
    ''' <summary>
    ''' ContactProfile (129) is a heading with four children, 130 to 133. Their request kinds are
    ''' raw values rather than named members.
    ''' </summary>
    <Description("Edit Contact Profile")>
    Contacts_EditContacts_OtherSalespersons_ContactProfile
    ''' <summary>
    ''' Categories, subscriptions and enquiries all answer the raw value 384, while relationships
    ''' answers 388. The same split is repeated under the NoSalespersons branch, so a change here
    ''' must be made in both places to keep them alike.
    ''' </summary>
    <Description("Edit Contact Categories"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_OtherSalespersons_ContactProfile_EditContactCategories
    <Description("Edit Contact Subscriptions"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_OtherSalespersons_ContactProfile_EditSubscripions
    <Description("Edit Contact Relationships"), PermissionResponse(CType(388, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_OtherSalespersons_ContactProfile_EditRelationships
    <Description("Edit Contact Enquiries"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_OtherSalespersons_ContactProfile_EditEnquiries
    ''' <summary>
    ''' Contacts_EditContacts_OtherSalespersons_EditCustomFields (134) answers Edit. The top-level
    ''' CustomFields group at 257 to 259 is a separate set of members and carries no request kinds.
    ''' </summary>
    <Description("Edit Custom Fields"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Contacts_EditContacts_OtherSalespersons_EditCustomFields
    ''' <summary>
    ''' EditWorkflows (135) heads four children: CreateWorkflows (136, Create),
    ''' EditWorkflowInformation (137, Set), ConvertWorkflowToJob (138, Set) and AppendWorkflows
    ''' (139, Access).
    ''' </summary>
    <Description("Edit Contact Workflows")>
    Contacts_EditContacts_OtherSalespersons_EditWorkflows
    <Description("Create Contact Workflows"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Contacts_EditContacts_OtherSalespersons_EditWorkflows_CreateWorkflows
    <Description("Edit Contact Workflow Information"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_OtherSalespersons_EditWorkflows_EditWorkflowInformation
    <Description("Convert Contact Workflow to Job"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_OtherSalespersons_EditWorkflows_ConvertWorkflowToJob
    <Description("Append a Workflow Template"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Contacts_EditContacts_OtherSalespersons_EditWorkflows_AppendWorkflows
    ''' <summary>
    ''' Contacts_EditContacts_NoSalespersons is 140. For example, Details here is 126 plus 15, which
    ''' is 141. AppendWorkflows is 139 plus 15, which is 154, the last member under
    ''' Contacts_EditContacts.
    ''' </summary>
    <Description("For No Salesperson")>
    Contacts_EditContacts_NoSalespersons
    <Description("Edit Contact Details"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_NoSalespersons_Details
    <Description("Edit Salesperson"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_NoSalespersons_EditSalesPerson
    <Description("Edit Referral Source"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_NoSalespersons_EditReferralSource
    <Description("Edit Contact Profile")>
    Contacts_EditContacts_NoSalespersons_ContactProfile
    <Description("Edit Contact Categories"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_NoSalespersons_ContactProfile_EditContactCategories
    <Description("Edit Contact Subscriptions"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_NoSalespersons_ContactProfile_EditSubscripions
    <Description("Edit Contact Relationships"), PermissionResponse(CType(388, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_NoSalespersons_ContactProfile_EditRelationships
    <Description("Edit Contact Enquiries"), PermissionResponse(CType(384, Foundation.PermissionRequestEnum))>
    Contacts_EditContacts_NoSalespersons_ContactProfile_EditEnquiries
    <Description("Edit Custom Fields"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Contacts_EditContacts_NoSalespersons_EditCustomFields
    <Description("Edit Contact Workflows")>
    Contacts_EditContacts_NoSalespersons_EditWorkflows
    <Description("Create Contact Workflows"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Contacts_EditContacts_NoSalespersons_EditWorkflows_CreateWorkflows
    <Description("Edit Contact Workflow Information"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_NoSalespersons_EditWorkflows_EditWorkflowInformation
    <Description("Convert Contact Workflow to Job"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContacts_NoSalespersons_EditWorkflows_ConvertWorkflowToJob
    <Description("Append a Workflow Template"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Contacts_EditContacts_NoSalespersons_EditWorkflows_AppendWorkflows
    ''' <summary>
    ''' Contacts_MergeContacts (155) is a heading with two children, MergeOnly at 156 and
    ''' MergeAndDelete at 157.
    ''' </summary>
    <Description("Merge Contacts")>
    Contacts_MergeContacts
    ''' <summary>
    ''' Merge Only and Merge And Delete both answer 109, so the attribute cannot tell them apart;
    ''' only the member itself does.
    ''' </summary>
    <Description("Merge Only"), PermissionResponse(CType(109, Foundation.PermissionRequestEnum))>
    Contacts_MergeContacts_MergeOnly
    <Description("Merge And Delete"), PermissionResponse(CType(109, Foundation.PermissionRequestEnum))>
    Contacts_MergeContacts_MergeAndDelete
    ''' <summary>
    ''' Contacts_AddContactActivities (158) answers Create itself and has no children. Adding
    ''' activities under Jobs instead goes through the AddActivities heading at 22 and its three
    ''' Create members.
    ''' </summary>
    <Description("Add Contact Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    Contacts_AddContactActivities
    ''' <summary>
    ''' Contact activities repeat the job and variation activity suffixes with matching request
    ''' kinds, except that there is no Re-Sequence member here.
    ''' </summary>
    <Description("Edit Contact Activities")>
    Contacts_EditContactActivities
    ''' <summary>
    ''' Contact activities run from 160 to 181 under the heading at 159. EditOffset through
    ''' EditOtherServiceProvider sit at 160 to 166, each 121 above its job and variation counterpart
    ''' at 39 to 45. After that the gap changes: EditUser is 47 there but 167 here.
    ''' </summary>
    <Description("Change Offset"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditOffset
    <Description("Change Duration"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditDuration
    <Description("Change Milestone"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditMilestone
    <Description("Change Auto Carbon Copy Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditAutoCarbonCopyActivities
    <Description("Change the Activity's Description"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditFreeTextOverride
    <Description("Change the Master-Sub Bulk Changeable flag"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditMasterSubBulkChangeable
    <Description("Change Service Provider for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditOtherServiceProvider
    <Description("Change User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditUser
    <Description("Change Forecasted Start Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditForecastedStart
    <Description("Change Forecasted Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditForecastedCompletion
    <Description("Change Booked Completion Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditOtherBookedCompletion
    <Description("Change Booked Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditOtherBookedStart
    <Description("Change Start Date for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditOtherStart
    <Description("Change Reforecast Baseline (RFB) flag"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditReforecastBaseline
    <Description("Un-Complete Activity"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_Uncomplete
    <Description("Complete Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_OtherComplete
    <Description("N/A Activity for Other User"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_OtherNA
    <Description("Select any date as Activity Completion Date"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditCompletionDate
    <Description("Move Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditSequence
    <Description("Change Predecessors and Successors"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    Contacts_EditContactActivities_EditPredecessorsSuccessors
    <Description("Change Linked WorkChain Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    Contacts_EditContactActivities_EditWorkChainActivities
    <Description("Carbon Copy Activities For Other Users"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    Contacts_EditContactActivities_CarbonCopyOtherActivities
    ''' <summary>
    ''' WorkflowTemplates (182) has two children: the create, edit and view member at 183, which
    ''' answers a raw value, and the delete member at 184, which answers Delete. DocumentTemplates
    ''' (251 to 253) has the same shape of a raw-valued member followed by a Delete member.
    ''' </summary>
    <Description("Workflow Templates")>
    WorkflowTemplates
    ''' <summary>
    ''' The request kind is the raw integer 13 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Create, Edit and View Workflow Templates"), PermissionResponse(CType(13, Foundation.PermissionRequestEnum))>
    WorkflowTemplates_AddEditViewWorkflowTemplates
    <Description("Delete Workflow Templates"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    WorkflowTemplates_RemoveWorkflowTemplates
    ''' <summary>
    ''' ServiceProviders (185) heads 186 to 190. Create is at 186, a raw 39 at 187, Delete at 188,
    ''' Set at 189 and a raw 47 at 190.
    ''' </summary>
    <Description("Service Providers")>
    ServiceProviders
    <Description("Add Service Providers"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    ServiceProviders_AddServiceProviders
    ''' <summary>
    ''' The request kind is the raw integer 39 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Edit Service Providers"), PermissionResponse(CType(39, Foundation.PermissionRequestEnum))>
    ServiceProviders_EditServiceProviders
    <Description("Delete Service Providers"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    ServiceProviders_RemoveServiceProviders
    ''' <summary>
    ''' ServiceProviders_EditActive (189) shares the description Change Active State and the Set
    ''' request kind with SystemSetup_Calendars_EditGlobalCalendars_EditActive at 350.
    ''' </summary>
    <Description("Change Active State"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ServiceProviders_EditActive
    ''' <summary>
    ''' The request kind is the raw integer 47 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Maintain WHS Compliance"), PermissionResponse(CType(47, Foundation.PermissionRequestEnum))>
    ServiceProviders_EditWHS
    ''' <summary>
    ''' Messages runs from 191 to 206. Under it are the subject heading at 192 with six children,
    ''' two direct action members at 199 and 200, and two persistent alert headings at 201 and 204
    ''' with two children each.
    ''' </summary>
    <Description("Messages")>
    Messages
    ''' <summary>
    ''' The six subject members 193 to 198 form two rows of three. First come no subject text for
    ''' general, work release and stoppage messages (193 to 195), then custom subject text in the
    ''' same order (196 to 198). Each custom member is therefore its no-text counterpart plus 3.
    ''' </summary>
    <Description("Message Subject")>
    Messages_Subject
    <Description("Add Messages with no Subject Text")>
    Messages_Subject_NoSubjectText
    <Description("Add Work Release Messages with no Subject Text")>
    Messages_Subject_WorkReleaseNoSubjectText
    <Description("Add Stoppage Messages with no Subject Text")>
    Messages_Subject_StoppageNoSubjectText
    <Description("Add Messages with custom Subject Text")>
    Messages_Subject_CustomSubjectText
    <Description("Add Work Release Messages with custom Subject Text")>
    Messages_Subject_WorkRelaseCustomSubjectText
    <Description("Add Stoppage Messages with custom Subject Text")>
    Messages_Subject_StoppageCustomSubjectText
    <Description("Delete Messages")>
    Messages_RemoveMessages
    <Description("View Other User's Alert Messages")>
    Messages_ViewOtherUsersAlertMessages
    ''' <summary>
    ''' Messages_PersistentJobAlerts (201) and Messages_PersistentContactAlerts (204) each have an
    ''' Add child followed by a Remove child, at 202 and 203 and at 205 and 206.
    ''' </summary>
    <Description("Persistent Job Alerts")>
    Messages_PersistentJobAlerts
    <Description("Add Persistent Job Alerts")>
    Messages_PersistentJobAlerts_AddPersistentJobAlert
    <Description("Delete Persistent Job Alerts")>
    Messages_PersistentJobAlerts_RemovePersistentJobAlert
    <Description("Persistent Contact Alerts")>
    Messages_PersistentContactAlerts
    <Description("Add Persistent Contact Alerts")>
    Messages_PersistentContactAlerts_AddPersistentContactAlert
    <Description("Delete Persistent Contact Alerts")>
    Messages_PersistentContactAlerts_RemovePersistentContactAlert
    ''' <summary>
    ''' Documents runs from 207 to 250. It has four branch headings at 208, 220, 232 and 237, then
    ''' two direct children, ViewAllDocumentTypes at 249 and ViewDocumentFilePath at 250.
    ''' </summary>
    <Description("Documents")>
    Documents
    ''' <summary>
    ''' The job and variation, service provider, and contact workflow document branches share the
    ''' same eleven child suffixes. Message documents have only Attach and EditDocuments, with two
    ''' children and no Generate, delete or historic file members. None of the document members
    ''' carries a PermissionResponse.
    ''' </summary>
    <Description("Job and Variation Documents")>
    Documents_JobVariationDocuments
    ''' <summary>
    ''' In the job and variation, service provider and contact workflow branches, each suffix sits
    ''' at the same distance from its heading: Attach is the heading plus 1 and
    ''' EditDocumentDescription is the heading plus 11. For example,
    ''' Documents_ServiceProviderDocuments_Attach is 220 plus 1, which is 221.
    ''' </summary>
    <Description("Attach Documents")>
    Documents_JobVariationDocuments_Attach
    <Description("Generate Documents")>
    Documents_JobVariationDocuments_Generate
    <Description("Delete Documents")>
    Documents_JobVariationDocuments_RemoveDocuments
    <Description("Un-version Documents")>
    Documents_JobVariationDocuments_UnVersionDocuments
    <Description("Delete Document Historic File")>
    Documents_JobVariationDocuments_RemoveHistoricFile
    <Description("Promote Historic File to Current")>
    Documents_JobVariationDocuments_PromoteHistoricFile
    <Description("Edit Historic Document Note")>
    Documents_JobVariationDocuments_EditHistoricFileNote
    ''' <summary>
    ''' EditDocuments (216) heads three children: EditDocumentType (217), EditAvailableOffline (218)
    ''' and EditDocumentDescription (219).
    ''' </summary>
    <Description("Edit Documents")>
    Documents_JobVariationDocuments_EditDocuments
    <Description("Change Document Type")>
    Documents_JobVariationDocuments_EditDocuments_EditDocumentType
    <Description("Change Available Offline")>
    Documents_JobVariationDocuments_EditDocuments_EditAvailableOffline
    <Description("Change Document Description")>
    Documents_JobVariationDocuments_EditDocuments_EditDocumentDescription
    <Description("Service Provider Documents")>
    Documents_ServiceProviderDocuments
    <Description("Attach Documents")>
    Documents_ServiceProviderDocuments_Attach
    <Description("Generate Documents")>
    Documents_ServiceProviderDocuments_Generate
    <Description("Delete Documents")>
    Documents_ServiceProviderDocuments_RemoveDocuments
    <Description("Un-version Documents")>
    Documents_ServiceProviderDocuments_UnVersionDocuments
    <Description("Delete Document Historic File")>
    Documents_ServiceProviderDocuments_RemoveHistoricFile
    <Description("Promote Historic File to Current")>
    Documents_ServiceProviderDocuments_PromoteHistoricFile
    <Description("Edit Historic Document Note")>
    Documents_ServiceProviderDocuments_EditHistoricFileNote
    <Description("Edit Documents")>
    Documents_ServiceProviderDocuments_EditDocuments
    <Description("Change Document Type")>
    Documents_ServiceProviderDocuments_EditDocuments_EditDocumentType
    <Description("Change Available Offline")>
    Documents_ServiceProviderDocuments_EditDocuments_EditAvailableOffline
    <Description("Change Document Description")>
    Documents_ServiceProviderDocuments_EditDocuments_EditDocumentDescription
    ''' <summary>
    ''' Documents_MessageDocuments is 232, and its members run from 233 to 236: Attach 233,
    ''' EditDocuments 234, EditDocumentType 235 and EditAvailableOffline 236. Its offsets do not
    ''' match the other branches: EditDocuments is the heading plus 2 here but plus 8 in the job and
    ''' variation branch.
    ''' </summary>
    <Description("Message Documents")>
    Documents_MessageDocuments
    <Description("Attach Documents")>
    Documents_MessageDocuments_Attach
    <Description("Edit Documents")>
    Documents_MessageDocuments_EditDocuments
    <Description("Change Document Type")>
    Documents_MessageDocuments_EditDocuments_EditDocumentType
    <Description("Change Available Offline")>
    Documents_MessageDocuments_EditDocuments_EditAvailableOffline
    ''' <summary>
    ''' Documents_ContactWorkflowDocuments is 237. Its eleven children run from 238 to 248 in the
    ''' same order as the job and variation branch, so each is 29 above its counterpart there.
    ''' </summary>
    <Description("Contact and Contact Workflow Documents")>
    Documents_ContactWorkflowDocuments
    <Description("Attach Documents")>
    Documents_ContactWorkflowDocuments_Attach
    <Description("Generate Documents")>
    Documents_ContactWorkflowDocuments_Generate
    <Description("Delete Documents")>
    Documents_ContactWorkflowDocuments_RemoveDocuments
    <Description("Un-version Documents")>
    Documents_ContactWorkflowDocuments_UnVersionDocuments
    <Description("Delete Document Historic File")>
    Documents_ContactWorkflowDocuments_RemoveHistoricFile
    <Description("Promote Historic File to Current")>
    Documents_ContactWorkflowDocuments_PromoteHistoricFile
    <Description("Edit Historic Document Note")>
    Documents_ContactWorkflowDocuments_EditHistoricFileNote
    <Description("Edit Documents")>
    Documents_ContactWorkflowDocuments_EditDocuments
    <Description("Change Document Type")>
    Documents_ContactWorkflowDocuments_EditDocuments_EditDocumentType
    <Description("Change Available Offline")>
    Documents_ContactWorkflowDocuments_EditDocuments_EditAvailableOffline
    <Description("Change Document Description")>
    Documents_ContactWorkflowDocuments_EditDocuments_EditDocumentDescription
    ''' <summary>
    ''' ViewAllDocumentTypes (249) and ViewDocumentFilePath (250) are direct children of Documents
    ''' that come after all four branches. The Documents subtree is therefore contiguous from 207 to
    ''' 250.
    ''' </summary>
    <Description("View all Document Types")>
    Documents_ViewAllDocumentTypes
    <Description("View Document File Path")>
    Documents_ViewDocumentFilePath
    ''' <summary>
    ''' DocumentTemplates (251) heads the maintenance member at 252, which answers a raw 77, and the
    ''' delete member at 253, which answers Delete.
    ''' </summary>
    <Description("Document Templates")>
    DocumentTemplates
    ''' <summary>
    ''' The request kind is the raw integer 77 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Create, Edit, Copy and View Document Templates"), PermissionResponse(CType(77, Foundation.PermissionRequestEnum))>
    DocumentTemplates_AddEditCopyViewDocumentTemplates
    <Description("Delete Document Templates"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    DocumentTemplates_RemoveDocumentTemplates
    ''' <summary>
    ''' HIAContractsOnline (254) has two children, AccountMaintenance at 255 and ContractMappings at
    ''' 256. None of the three carries a PermissionResponse.
    ''' </summary>
    <Description("HIA Contracts Online")>
    HIAContractsOnline
    <Description("HIA Account Maintenance")>
    HIAContractsOnline_AccountMaintenance
    <Description("HIA Contract Mappings")>
    HIAContractsOnline_ContractMappings
    ''' <summary>
    ''' CustomFields (257) has the children Edit (258) and View (259), neither with a request kind.
    ''' Their descriptions are the single words Edit and View, which the InspectionsManagement
    ''' members at 381, 382, 384 and 385 also use.
    ''' </summary>
    <Description("Custom Fields")>
    CustomFields
    <Description("Edit")>
    CustomFields_Edit
    <Description("View")>
    CustomFields_View
    ''' <summary>
    ''' StoredSearches runs from 260 to 281, with three branch headings at 261, 268 and 275, seven
    ''' values apart. Within each branch the six children keep the same order, so a child is its
    ''' heading plus the same offset in every branch.
    ''' </summary>
    <Description("Stored Searches")>
    StoredSearches
    ''' <summary>
    ''' Each of the three search branches has the same six suffixes. Viewing answers View, deleting
    ''' answers Delete, renaming and moving answer Set, and updating filter criteria answers Edit.
    ''' </summary>
    <Description("Activity Search")>
    StoredSearches_ActivitySearch
    ''' <summary>
    ''' For example, ViewOtherStoredSearches is the heading plus 1 (262, 269 and 276), and
    ''' EditSequenceCompany is the heading plus 6 (267, 274 and 281).
    ''' </summary>
    <Description("View Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    StoredSearches_ActivitySearch_ViewOtherStoredSearches
    <Description("Delete Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    StoredSearches_ActivitySearch_RemoveOtherStoredSearches
    <Description("Rename Other User's Stored Company Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_ActivitySearch_EditOtherCompanyName
    <Description("Update Other User's Stored Company Search Filter Criteria"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    StoredSearches_ActivitySearch_EditOtherCompanyFilterCriteria
    <Description("Move Other User's Stores Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_ActivitySearch_EditSequenceOtherUsers
    <Description("Move Company Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_ActivitySearch_EditSequenceCompany
    <Description("Message Search")>
    StoredSearches_MessageSearch
    <Description("View Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    StoredSearches_MessageSearch_ViewOtherStoredSearches
    <Description("Delete Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    StoredSearches_MessageSearch_RemoveOtherStoredSearches
    <Description("Rename Other User's Stored Company Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_MessageSearch_EditOtherCompanyName
    <Description("Update Other User's Stored Company Search Filter Criteria"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    StoredSearches_MessageSearch_EditOtherCompanyFilterCriteria
    <Description("Move Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_MessageSearch_EditSequenceOtherUsers
    <Description("Move Company Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_MessageSearch_EditSequenceCompany
    <Description("Variation Search")>
    StoredSearches_VariationSearch
    <Description("View Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    StoredSearches_VariationSearch_ViewOtherStoredSearches
    <Description("Delete Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    StoredSearches_VariationSearch_RemoveOtherStoredSearches
    <Description("Rename Other User's Stored Company Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_VariationSearch_EditOtherCompanyName
    <Description("Update Other User's Stored Company Search Filter Criteria"), PermissionResponse(Foundation.PermissionRequestEnum.Edit)>
    StoredSearches_VariationSearch_EditOtherCompanyFilterCriteria
    <Description("Move Other User's Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_VariationSearch_EditSequenceOtherUsers
    <Description("Move Company Stored Searches"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    StoredSearches_VariationSearch_EditSequenceCompany
    ''' <summary>
    ''' ExecutiveReporter (282) heads 283 to 286. Only the delete member at 285 answers a named
    ''' request kind; the other three use the raw values 69, 72 and 72.
    ''' </summary>
    <Description("Executive Reporter")>
    ExecutiveReporter
    ''' <summary>
    ''' The request kind is the raw integer 69 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Create, Edit and View Executive Reports"), PermissionResponse(CType(69, Foundation.PermissionRequestEnum))>
    ExecutiveReporter_AddEditViewReports
    ''' <summary>
    ''' The raw value 72 is shared by Generate Executive Reports, View Report Categories and the
    ''' four permission maintenance members under SystemSetup_Permissions. Renumbering
    ''' PermissionRequestEnum affects all six together.
    ''' </summary>
    <Description("Generate Executive Reports"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    ExecutiveReporter_GenerateReports
    <Description("Delete Executive Reports"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    ExecutiveReporter_RemoveReports
    <Description("View Report Categories"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    ExecutiveReporter_ViewAllReportCategories
    ''' <summary>
    ''' ClientPortal runs from 287 to 307. Its direct children are ClientPortalMessages (288), four
    ''' Set members at 292 to 295, ClientPortalDocuments (296) and ClientPortalDefectRequests (299).
    ''' </summary>
    <Description("Client Portal")>
    ClientPortal
    ''' <summary>
    ''' ClientPortal_ClientPortalMessages (288) has descendants at 289 to 291 and again at 304 to
    ''' 307. The documents and defect request members between them split its subtree in two.
    ''' </summary>
    <Description("Client Portal Messages")>
    ClientPortal_ClientPortalMessages
    <Description("Add and Remove Client Portal Messages")>
    ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages
    ''' <summary>
    ''' Adding a client portal message (290) answers Set, while removing one (291) answers Delete.
    ''' On this side, adding does not answer Create.
    ''' </summary>
    <Description("Add Client Portal Messages"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_AddClientPortalMessage
    <Description("Remove Client Portal Messages"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_RemoveClientPortalMessage
    ''' <summary>
    ''' CompleteClientPortalActivityForOther (292) answers Set, as do the OtherComplete members
    ''' under activity editing at 55, 74 and 175.
    ''' </summary>
    <Description("Complete Client Portal Activities for other Users"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ClientPortal_CompleteClientPortalActivityForOther
    <Description("Set Job Client Portal Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ClientPortal_EditJobClientPortalActivities
    <Description("Set Workflow Template Client Portal Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ClientPortal_EditWorkflowTemplateClientPortalActivities
    <Description("Edit Client Portal Service Details"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    ClientPortal_EditClientPortalServiceDetails
    ''' <summary>
    ''' ClientPortal_ClientPortalDocuments (296) and its children AddDocuments (297) and
    ''' RemoveDocuments (298) carry no PermissionResponse. The add and remove message members at 290
    ''' and 291 do carry one.
    ''' </summary>
    <Description("Client Portal Documents")>
    ClientPortal_ClientPortalDocuments
    <Description("Add Client Portal Documents")>
    ClientPortal_ClientPortalDocuments_AddDocuments
    <Description("Remove Client Portal Documents")>
    ClientPortal_ClientPortalDocuments_RemoveDocuments
    ''' <summary>
    ''' ClientPortal_ClientPortalDefectRequests (299) heads 300 to 303: the review screen member,
    ''' the notification heading at 301, and that heading's two Check children at 302 and 303.
    ''' </summary>
    <Description("Defect Requests")>
    ClientPortal_ClientPortalDefectRequests
    <Description("View Defect Request Review Screen")>
    ClientPortal_ClientPortalDefectRequests_ViewDefectRequestReviewScreen
    <Description("Enable Defect Request Notification")>
    ClientPortal_ClientPortalDefectRequests_EnableDefectRequestNotification
    <Description("Check My Jobs")>
    ClientPortal_ClientPortalDefectRequests_EnableDefectRequestNotification_CheckMyJobs
    <Description("Check All Jobs")>
    ClientPortal_ClientPortalDefectRequests_EnableDefectRequestNotification_CheckAllJobs
    ''' <summary>
    ''' By name this member and its two children belong to ClientPortal_ClientPortalMessages, but
    ''' they sit after the defect request members. A group's members are therefore not contiguous by
    ''' value, so a parent's children can be found only by name prefix, not by a value range.
    ''' </summary>
    <Description("Enable Client Portal Message Notification")>
    ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations
    <Description("Check My Jobs")>
    ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckMyJobs
    <Description("Check All Jobs")>
    ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckAllJobs
    ''' <summary>
    ''' ClientPortal_ClientPortalMessages_ViewMessageReviewScreen (307) is the last ClientPortal
    ''' member. It is a direct child of the messages heading at 288, nineteen values away.
    ''' </summary>
    <Description("View Client Portal Message Review Screen")>
    ClientPortal_ClientPortalMessages_ViewMessageReviewScreen
    ''' <summary>
    ''' SystemSetup runs from 308 to 367 and is the largest group after Jobs and Contacts. It has
    ''' ten direct children, from EditViewSyncGroups at 309 to SMS at 363.
    ''' </summary>
    <Description("System Setup")>
    SystemSetup
    <Description("Edit and View Sync Groups")>
    SystemSetup_EditViewSyncGroups
    ''' <summary>
    ''' SystemSetup_Maintenance (310) has nine children, 311 to 319, and each of them answers View.
    ''' </summary>
    <Description("Maintenance")>
    SystemSetup_Maintenance
    <Description("Service Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewServices
    <Description("Service Type Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewServiceTypes
    <Description("Region Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewRegions
    <Description("Document Type Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewDocumentTypes
    <Description("Workflow Status Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewWorkflowStatus
    <Description("Report Category Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewReportCategory
    <Description("Work Category Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewWorkCategories
    <Description("Field Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_EditViewFields
    <Description("Contact Maintenance"), PermissionResponse(Foundation.PermissionRequestEnum.View)>
    SystemSetup_Maintenance_ContactMaintenance
    ''' <summary>
    ''' SystemSetup_Users (320) heads 321 to 325. The raw 45 member is at 321, then Set at 322,
    ''' Access at 323 and Delete at 324. GoOnlineOfflineWithoutSync at 325 has no request kind.
    ''' </summary>
    <Description("Users")>
    SystemSetup_Users
    ''' <summary>
    ''' The request kind is the raw integer 45 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Create, Edit and View Users"), PermissionResponse(CType(45, Foundation.PermissionRequestEnum))>
    SystemSetup_Users_AddEditViewUsers
    <Description("Set User as Logged Out"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Users_EditLoggedOut
    <Description("Change Users Globally"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    SystemSetup_Users_ChangeUsersGlobally
    <Description("Delete Users"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    SystemSetup_Users_RemoveUser
    <Description("Work Offline without Sync'ing")>
    SystemSetup_Users_GoOnlineOfflineWithoutSync
    ''' <summary>
    ''' SystemSetup_Permissions (326) has two headings: GlobalPermissions at 327 with children 328
    ''' to 330, and UserPermissions at 331 with children 332 and 333. The user side repeats the
    ''' EditViewPermissions and EditViewParentPermissionGroups suffixes but has no group maintenance
    ''' member.
    ''' </summary>
    <Description("Permissions")>
    SystemSetup_Permissions
    <Description("Global Permissions")>
    SystemSetup_Permissions_GlobalPermissions
    ''' <summary>
    ''' The request kind is the raw integer 43, while the two other global permission members answer
    ''' 72.
    ''' </summary>
    <Description("Maintain Global Permission Groups"), PermissionResponse(CType(43, Foundation.PermissionRequestEnum))>
    SystemSetup_Permissions_GlobalPermissions_AddEditViewDeleteGroup
    <Description("Maintain Permissions"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    SystemSetup_Permissions_GlobalPermissions_EditViewPermissions
    <Description("Maintain Parent Permission Groups"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    SystemSetup_Permissions_GlobalPermissions_EditViewParentPermissionGroups
    <Description("User Permissions")>
    SystemSetup_Permissions_UserPermissions
    <Description("Maintain Permissions"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    SystemSetup_Permissions_UserPermissions_EditViewPermissions
    <Description("Maintain Parent Permission Groups"), PermissionResponse(CType(72, Foundation.PermissionRequestEnum))>
    SystemSetup_Permissions_UserPermissions_EditViewParentPermissionGroups
    ''' <summary>
    ''' SystemSetup_Options (334) heads ten children at 335 to 344, from general options at 335 to
    ''' contact options at 344.
    ''' </summary>
    <Description("Options")>
    SystemSetup_Options
    ''' <summary>
    ''' All ten options members answer the same raw value 40, so they differ only by member, not by
    ''' request kind.
    ''' </summary>
    <Description("Edit and View General Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewGeneralOptions
    <Description("Edit and View Grid Format Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewGridFormatOptions
    <Description("Edit and View Variation Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewVariationOptions
    <Description("Edit and View Work Release Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewWorkReleaseOptions
    <Description("Edit and View Offline Sync Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewOfflineSyncOptions
    <Description("Edit and View Job Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewJobOptions
    <Description("Edit and View Service Provider Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewServiceProviderOptions
    <Description("Edit and View Message Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewMessageOptions
    <Description("Edit and View Document Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewDocumentOptions
    <Description("Edit and View Contact Options"), PermissionResponse(CType(40, Foundation.PermissionRequestEnum))>
    SystemSetup_Options_EditViewContactOptions
    ''' <summary>
    ''' SystemSetup_Calendars (345) heads 346 to 355. AddGlobalCalendars is at 346 (Create), the
    ''' EditGlobalCalendars heading at 347 with seven children at 348 to 354, and
    ''' RemoveGlobalCalendars at 355 (Delete).
    ''' </summary>
    <Description("Global Non Work Day Calendars")>
    SystemSetup_Calendars
    <Description("Add Global Calendars"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    SystemSetup_Calendars_AddGlobalCalendars
    ''' <summary>
    ''' This heading has no request kind, while each of its children has its own.
    ''' </summary>
    <Description("Edit Global Calendars")>
    SystemSetup_Calendars_EditGlobalCalendars
    <Description("Change Name"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Calendars_EditGlobalCalendars_EditName
    <Description("Change Parent Calendar"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Calendars_EditGlobalCalendars_EditParentCalendar
    <Description("Change Active State"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Calendars_EditGlobalCalendars_EditActive
    <Description("Set the Default Workflow Template Calendar"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Calendars_EditGlobalCalendars_EditDefaultWorkflowTemplateCalendar
    ''' <summary>
    ''' Events follow the same add, change and remove pattern as calendars. AddEvents (352) answers
    ''' Create, EditEvents (353) answers Set and RemoveEvents (354) answers Delete.
    ''' </summary>
    <Description("Add Events"), PermissionResponse(Foundation.PermissionRequestEnum.Create)>
    SystemSetup_Calendars_EditGlobalCalendars_AddEvents
    <Description("Edit Events"), PermissionResponse(Foundation.PermissionRequestEnum.Set)>
    SystemSetup_Calendars_EditGlobalCalendars_EditEvents
    <Description("Delete Events"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    SystemSetup_Calendars_EditGlobalCalendars_RemoveEvents
    <Description("Delete Global Calendars"), PermissionResponse(Foundation.PermissionRequestEnum.Delete)>
    SystemSetup_Calendars_RemoveGlobalCalendars
    ''' <summary>
    ''' SystemSetup_StaffGroups (356) and its children ViewStaffGroups (357) and EditStaffGroups
    ''' (358) carry no PermissionResponse.
    ''' </summary>
    <Description("Staff Groups")>
    SystemSetup_StaffGroups
    <Description("View Staff Groups")>
    SystemSetup_StaffGroups_ViewStaffGroups
    <Description("Edit Staff Groups")>
    SystemSetup_StaffGroups_EditStaffGroups
    ''' <summary>
    ''' Online and Offline are reused here as suffixes under a different parent from the variation
    ''' ones, and unlike those they carry no PermissionResponse.
    ''' </summary>
    <Description("Auto-Upgrader Access")>
    SystemSetup_AutoUpgrader
    ''' <summary>
    ''' SystemSetup_AutoUpgrader_Online is 360 and Offline is 361, far from the variation Online and
    ''' Offline members at 17 and 18.
    ''' </summary>
    <Description("Online")>
    SystemSetup_AutoUpgrader_Online
    <Description("Offline")>
    SystemSetup_AutoUpgrader_Offline
    ''' <summary>
    ''' The request kind is the raw integer 7 cast to PermissionRequestEnum, unchecked by the
    ''' compiler.
    ''' </summary>
    <Description("Alter the Whiteboard Company Milestone Set"), PermissionResponse(CType(7, Foundation.PermissionRequestEnum))>
    SystemSetup_AlterWhiteboardCompanyMilestoneSet
    ''' <summary>
    ''' SystemSetup_SMS (363) heads four members at 364 to 367, none with a request kind. SendAlert
    ''' at 367 is the last member under SystemSetup.
    ''' </summary>
    <Description("SMS")>
    SystemSetup_SMS
    <Description("Gateway Configuration")>
    SystemSetup_SMS_Configuration
    <Description("View Log")>
    SystemSetup_SMS_ViewLog
    <Description("Send SMS Work Release")>
    SystemSetup_SMS_SendWorkRelease
    <Description("Send SMS Alert")>
    SystemSetup_SMS_SendAlert
    ''' <summary>
    ''' BulkActions runs from 368 to 371: the heading, then complete, N/A and un-complete in that
    ''' order.
    ''' </summary>
    <Description("Bulk Actions")>
    BulkActions
    ''' <summary>
    ''' All three bulk actions answer Access, not Set, although the matching single activity
    ''' permissions under Jobs_EditJobs answer Set.
    ''' </summary>
    <Description("Bulk Complete Selected Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    BulkActions_CompleteSelectedActivities
    <Description("Bulk N/A Selected Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    BulkActions_NASelectedActivities
    <Description("Bulk Un-Complete Selected Activities"), PermissionResponse(Foundation.PermissionRequestEnum.Access)>
    BulkActions_UncompleteSelectedActivities
    ''' <summary>
    ''' This member has no underscore, so it has no parent and no children in the name tree. It
    ''' still sits between BulkActions and OnSiteService by value.
    ''' </summary>
    <Description("Enable the Right Click Export functionality")>
    ExportGridToExcelFuncionality
    ''' <summary>
    ''' OnSiteService (373) heads five children at 374 to 378, none with a PermissionResponse.
    ''' </summary>
    <Description("OnSite Service")>
    OnSiteService
    <Description("Upgrade Database")>
    OnSiteService_UpgradeDatabase
    <Description("Emailer Config")>
    OnSiteService_ReportEmailerConfig
    <Description("Report Emailer Operations")>
    OnSiteService_ReportEmailerOperations
    <Description("Service Provider Override Service Config")>
    OnSiteService_ServiceProviderOverrideServiceConfig
    <Description("Document Metadata Caching Service Config")>
    OnSiteService_DocumentMetaDataCachingServiceConfig
    ''' <summary>
    ''' InspectionsManagement runs from 379 to 388. The questions heading is at 380 with View 381
    ''' and Edit 382, and the templates heading is at 383 with View 384 and Edit 385. Three direct
    ''' children follow at 386 to 388.
    ''' </summary>
    <Description("Inspections Management")>
    InspectionsManagement
    <Description("Inspection Questions")>
    InspectionsManagement_InspectionQuestions
    <Description("View")>
    InspectionsManagement_InspectionQuestions_View
    <Description("Edit")>
    InspectionsManagement_InspectionQuestions_Edit
    <Description("Inspection Templates")>
    InspectionsManagement_InspectionTemplates
    <Description("View")>
    InspectionsManagement_InspectionTemplates_View
    <Description("Edit")>
    InspectionsManagement_InspectionTemplates_Edit
    ''' <summary>
    ''' CompleteOtherUsersInspection (386) and CreateInspection (387) carry no request kind; no
    ''' member under InspectionsManagement carries one.
    ''' </summary>
    <Description("Complete Other User's Inspections")>
    InspectionsManagement_CompleteOtherUsersInspection
    <Description("Create Inspection")>
    InspectionsManagement_CreateInspection
    ''' <summary>
    ''' This is the last member, value 388. Appending a new member after it leaves every existing
    ''' value unchanged.
    ''' </summary>
    <Description("Delete Inspection")>
    InspectionsManagement_DeleteInspection
End Enum
