<%@ Page Language="C#" Inherits="test" %>
