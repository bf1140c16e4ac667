<%@ WebService Language="VB" Class="CALLAVEL.TARGET.BS.WebService.WovenService" %>
