<%@ WebHandler Language="VB" Class="handler_mia_autoprov" %>
