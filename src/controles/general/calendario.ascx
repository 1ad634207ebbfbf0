<%@ Control Language="C#" Inherits="controles_general_calendario" %>
<style type="text/css">.calendario_evento{background-color:#FFC0C0}</style>
<asp:Calendar ID="cal_calendario" runat="server" FirstDayOfWeek="Monday" DayNameFormat="FirstTwoLetters" BorderColor="#999999" CellPadding="2">
  <SelectedDayStyle BackColor="#336699" ForeColor="White" Font-Bold="true" />
  <TodayDayStyle Font-Underline="true" />
  <OtherMonthDayStyle ForeColor="#999999" />
  <TitleStyle BackColor="#DDDDDD" />
</asp:Calendar>
