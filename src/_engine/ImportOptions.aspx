<%@ Page AutoEventWireup="false" Inherits="ObbeLia.ImportOptions" %>
<div class="ImportOptions">
    <div class="settings_section">Scheduled Sync</div>
    <div class="settings_fieldrow"><div class="fldlabel">Sync From</div><div class="fldvalue"><select id="selSyncType">
        <option value="">(none)</option>
        <option value="syncad">Active Directory</option>
        <option value="syncazuread">Entra ID</option>
    </select></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Schedule</div><div class="fldvalue"><select id="selSyncSchedule" onchange="OnSyncScheduleChange()">
        <option value="off">Off</option>
        <option value="hourly">Hourly</option>
        <option value="daily">Daily</option>
        <option value="twicedaily">Twice a day</option>
        <option value="weekly">Weekly</option>
    </select></div></div>
    <div class="settings_fieldrow"><div class="fldlabel">Time</div><div class="fldvalue">
        <select id="selSyncTime1"><option>00:00</option><option>01:00</option><option>02:00</option><option>03:00</option><option>04:00</option><option>05:00</option><option>06:00</option><option>07:00</option><option>08:00</option><option>09:00</option><option>10:00</option><option>11:00</option><option>12:00</option><option>13:00</option><option>14:00</option><option>15:00</option><option>16:00</option><option>17:00</option><option>18:00</option><option>19:00</option><option>20:00</option><option>21:00</option><option>22:00</option><option>23:00</option></select>
        <select id="selSyncTime2"><option>00:00</option><option>01:00</option><option>02:00</option><option>03:00</option><option>04:00</option><option>05:00</option><option>06:00</option><option>07:00</option><option>08:00</option><option>09:00</option><option>10:00</option><option>11:00</option><option>12:00</option><option>13:00</option><option>14:00</option><option>15:00</option><option>16:00</option><option>17:00</option><option>18:00</option><option>19:00</option><option>20:00</option><option>21:00</option><option>22:00</option><option>23:00</option></select>
        <select id="selSyncDay"><option value="0">Sunday</option><option value="1">Monday</option><option value="2">Tuesday</option><option value="3">Wednesday</option><option value="4">Thursday</option><option value="5">Friday</option><option value="6">Saturday</option></select>
        <span id="spnSyncTimeZone" class="settings_hint"></span>
    </div></div>
    <div id="divSyncNextRun" class="settings_hint"></div>
    <div id="divSyncLastResult" class="settings_hint"></div>
    <div id="divSyncMappingWarning" class="settings_warning" style="display:none"></div>
    <button type="button" class="btn btn-success" onclick="SaveSyncSchedule()">Save Schedule</button>
</div>
<script><%= SyncSettingsScript %></script>
