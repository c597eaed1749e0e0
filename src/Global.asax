<%@ Application Language="vb" Inherits="GlobalSearch.Global" %>
