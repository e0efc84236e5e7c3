-- The template project's database. The build makes data/project.db from this file with sqlite3;
-- a new project is a copy of template_project. Tables and columns: shared/SCHEMA.md.
CREATE TABLE [_Employees] ([id] TEXT UNIQUE, [firstname] TEXT, [lastname] TEXT, [username] TEXT, [password] TEXT, [email] TEXT, [department] TEXT,
  [SecurityGroup_id] TEXT, [desk_id] TEXT, [floor_id] TEXT, [top] TEXT, [left] TEXT, [width] TEXT, [height] TEXT, [picalign] TEXT, [latitude] TEXT, [longitude] TEXT,
  [address] TEXT, [city] TEXT, [state] TEXT, [zip] TEXT, [country] TEXT, [CustomClickURL] TEXT, [Enable My iCal] TEXT, [category] TEXT,
  [sys_supervisor_id] TEXT, [sys_supervisor_key] TEXT, [sys_supervisor_src] TEXT, [sys_dn] TEXT, [sys_azureid] TEXT, [sys_adimagebytes] TEXT, [sys_presence] TEXT, [sys_suppressnotifications] TEXT);
CREATE TABLE [_Desks] ([desk_id] TEXT UNIQUE, [deskname] TEXT, [floor_id] TEXT, [Category] TEXT, [depts_can_book] TEXT, [top] TEXT, [left] TEXT, [width] TEXT, [height] TEXT,
  [picalign] TEXT, [latitude] TEXT, [longitude] TEXT, [CustomClickURL] TEXT, [key] TEXT);
CREATE TABLE [_Assets] ([asset_id] TEXT UNIQUE, [name] TEXT, [category] TEXT, [floor_id] TEXT, [employee_id] TEXT, [top] TEXT, [left] TEXT, [width] TEXT, [height] TEXT,
  [picalign] TEXT, [latitude] TEXT, [longitude] TEXT, [CustomClickURL] TEXT, [employee count] TEXT, [floors] TEXT, [key] TEXT);
CREATE TABLE [_Bookings] ([booking_id] TEXT, [desk_id] TEXT, [employee_id] TEXT, [employee_name] TEXT DEFAULT '', [title] TEXT, [StartTime] TEXT, [EndTime] TEXT, [BookingType] TEXT,
  [recurrence] TEXT, [recurrence_type] TEXT DEFAULT '', [recurrence_start] TEXT DEFAULT '', [recurrence_end] TEXT DEFAULT '', [recurrence_exceptions] TEXT DEFAULT '',
  [recurrence_parent_id] TEXT DEFAULT '', [Category] TEXT);
CREATE TABLE [_Floors] ([floor_id] TEXT, [FloorName] TEXT, [FloorURL] TEXT, [width] INTEGER, [height] INTEGER, [floorscale] REAL, [PanelTheme] TEXT, [MapType] TEXT,
  [MapZoom] TEXT, [MapLatLng] TEXT, [namingrules] TEXT DEFAULT '');
CREATE TABLE [_FieldProperties] ([formtype] TEXT, [fieldname] TEXT, [fieldtype] TEXT, [order] INTEGER, [alias] TEXT, [DisplayName] TEXT, [defaultvalue] TEXT, [listitems] TEXT,
  [hidecategories] TEXT, [required] TEXT, [namepanelclass] TEXT, [editprofile] TEXT, [adminonly] TEXT, [locked] TEXT);
CREATE TABLE [_SecurityGroups] ([SecurityGroup_id] TEXT, [Security Group] TEXT, [permissions] TEXT, [Hidden Pages] TEXT, [Booking_Allowed_Days] TEXT, [Booking_Max_Advance_Days] TEXT,
  [Booking_Max_Active] TEXT, [protect_from_sync] TEXT);
CREATE TABLE [_Moves] ([move_id] TEXT, [employee_id] TEXT, [desk_id] TEXT, [olddesk_id] TEXT, [requestedby_id] TEXT, [approvedby_id] TEXT, [status] TEXT, [requestdate] TEXT);
CREATE TABLE [_Properties] ([property] TEXT, [value] TEXT);
CREATE TABLE [_Contents] ([name] TEXT, [value] TEXT);
CREATE TABLE [_ActivityLog] ([id] TEXT, [time] TEXT, [user] TEXT, [IP Address] TEXT, [action] TEXT, [description] TEXT);
CREATE TABLE [_AuthTokens] (token_id TEXT, username TEXT, expires TEXT);
CREATE TABLE [_RecycleBin] (recycle_id TEXT, entity_type TEXT, entity_id TEXT, entity_name TEXT, snapshot_json TEXT, deleted_by TEXT, deleted_date TEXT, image_files TEXT);
CREATE TABLE [_Notifications] (notification_id TEXT, employee_id TEXT, event_type TEXT, title TEXT, message TEXT, link_entity TEXT, link_id TEXT, is_read TEXT, created_date TEXT);
CREATE TABLE [_Layers] (layer_id TEXT, layertype TEXT, layername TEXT, layersql TEXT, applied INTEGER, layerorder INTEGER, opacity REAL DEFAULT 1.0, scope TEXT DEFAULT 'global', floor_id TEXT);
CREATE TABLE [_Reports] ([id] TEXT, [name] TEXT, [type] TEXT, [description] TEXT, [sql] TEXT, [styles] TEXT);
CREATE TABLE [_ServiceRequests] ([request_id] TEXT, [category] TEXT, [createdby] TEXT, [employee_id] TEXT, [requestdate] TEXT, [assignedto] TEXT, [requestrec] TEXT, [description] TEXT, [status] TEXT);

-- The administrator (its password is set when a project is added) and the sample user that
-- adding a project deletes.
INSERT INTO [_Employees] ([id],[firstname],[lastname],[username],[password],[SecurityGroup_id],[floor_id]) VALUES ('admin','Admin','','admin','','admin','-1');
INSERT INTO [_Employees] ([id],[firstname],[lastname],[username],[password],[SecurityGroup_id],[floor_id]) VALUES ('user','Sample','User','user','','staff','-1');

INSERT INTO [_SecurityGroups] ([SecurityGroup_id],[Security Group],[permissions],[Hidden Pages]) VALUES ('admin','Administrators','[all]','');
INSERT INTO [_SecurityGroups] ([SecurityGroup_id],[Security Group],[permissions],[Hidden Pages]) VALUES ('staff','Staff','request_move,can_book,request_service','folder_tools');
INSERT INTO [_SecurityGroups] ([SecurityGroup_id],[Security Group],[permissions],[Hidden Pages]) VALUES ('public','Public','','folder_tools');

INSERT INTO [_Properties] ([property],[value]) VALUES ('theme','Standard');
INSERT INTO [_Properties] ([property],[value]) VALUES ('showsidemenu','true');
INSERT INTO [_Properties] ([property],[value]) VALUES ('autorefresh','true');
INSERT INTO [_Properties] ([property],[value]) VALUES ('restricted','false');
INSERT INTO [_Properties] ([property],[value]) VALUES ('dateformat','MDY12');
INSERT INTO [_Properties] ([property],[value]) VALUES ('maxsearchrows','50');

INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('openrequests','Open Requests','list_requests','Open Requests','SELECT * FROM _ServiceRequests WHERE status <> ''closed''');
INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('closedrequests','Closed Requests','list_requests','Closed Requests','SELECT * FROM _ServiceRequests WHERE status = ''closed''');
INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myassignedrequests','My Assigned Requests','list_requests','My Assigned Requests','SELECT _ServiceRequests.* FROM _ServiceRequests INNER JOIN _Employees ON _ServiceRequests.assignedto = _Employees.id WHERE _Employees.username = ''{username}'' AND _ServiceRequests.status <> ''closed''');
INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myrequests','My Requests','list_requests','My Requests','SELECT _ServiceRequests.* FROM _ServiceRequests WHERE _ServiceRequests.createdby = ''{empid}'' AND _ServiceRequests.status <> ''closed''');
INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myclosedrequests','My Closed Requests','list_requests','My Closed Requests','SELECT _ServiceRequests.* FROM _ServiceRequests WHERE _ServiceRequests.createdby = ''{empid}'' AND _ServiceRequests.status = ''closed''');
INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('employees','Employees','list','Employees','SELECT * FROM _Employees ORDER BY lastname');

INSERT INTO [_Contents] ([name],[value]) VALUES ('contents','{"children":[{"key":"list_employees","title":"Employees","icon":"../_engine/images/pageicon_staff.png"},{"key":"folder_tools","title":"Tools","folder":true,"children":[{"key":"tool_settings","title":"Settings","icon":"../_engine/images/pageicon_settings.png"},{"key":"tool_securitygroups","title":"Security Groups","icon":"../_engine/images/pageicon_securitygroups.png"},{"key":"tool_adminreports","title":"Admin Reports","icon":"../_engine/images/pageicon_report.png"},{"key":"tool_userreports","title":"User Reports","icon":"../_engine/images/pageicon_report.png"},{"key":"tool_import","title":"Import","icon":"../_engine/images/pageicon_import.png"},{"key":"tool_backup","title":"Backup","icon":"../_engine/images/pageicon_backup.png"},{"key":"tool_exporttopdf","title":"Export to PDF","icon":"../_engine/images/pageicon_exportpdf.png"},{"key":"tool_exporttojpg","title":"Export to JPG","icon":"../_engine/images/pageicon_exportjpg.png"},{"key":"tool_printfloors","title":"Print Floors","icon":"../_engine/images/pageicon_print.png"},{"key":"tool_about","title":"About","icon":"../_engine/images/pageicon_about.png"}]}]}');
