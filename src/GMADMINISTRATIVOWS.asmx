<%@ WebService Language="VB" Class="lanlato.GMADMINISTRATIVOWS" %>
