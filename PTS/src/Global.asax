<%@ Application Inherits="PTS.MvcApplication" Language="VB" %>
