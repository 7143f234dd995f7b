// Client checks shared by AddMt.aspx and modifymeeting.aspx.
var numberBoxes = ["Tbox_Year", "Tbox_Month", "Tbox_Day", "Tbox_Hour", "Tbox_Minute", "Tbox_Seconds", "MaxPeople"];

function isNumber(value) {
    return /^\d+$/.test(value);
}

function isnum(box) {
    if (!isNumber(box.value)) {
        alert("请输入数字！");
        box.value = "";
    }
}

function checkData() {
    if (document.getElementById("Tbx_MeetingName").value == "") {
        alert("请输入会议名称！");
        return false;
    }
    for (var i = 0; i < numberBoxes.length; i++) {
        if (!isNumber(document.getElementById(numberBoxes[i]).value)) {
            alert("请输入数字！");
            return false;
        }
    }
    return true;
}

function cheonclick(id, flag) {
    var boxes = document.getElementById("DataGrid_Man").getElementsByTagName("input");
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i].id.indexOf("CheckBox_Attend") >= 0) {
            boxes[i].checked = flag;
        }
    }
}
