<%@ Control Language="C#" Inherits="ucClickConfirmation" %>

