<%@ Page Language="C#" MasterPageFile="~/Template/Master.master" Inherits="LicensesPage" %>
