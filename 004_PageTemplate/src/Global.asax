<%@ Application Language="C#" Inherits="PageTemplate.Global" %>
