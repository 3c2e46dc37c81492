// Culture settings that the base pages hand to the browser, for the page scripts that check dates and numbers.
document.cookie = "JSEnabled=1; path=/";
var panelCulture = { dir: "ltr", datePattern: "", invalidDateMessage: "", decimalSeparator: ".", groupSeparator: "," };

function setRtlAlignment(dir) {
    panelCulture.dir = dir;
    document.documentElement.setAttribute("dir", dir);
}

function SetCurrentCultureDateFormat(datePattern, invalidDateMessage) {
    panelCulture.datePattern = datePattern;
    panelCulture.invalidDateMessage = invalidDateMessage;
}

function setCultureNumberSeparators(decimalSeparator, groupSeparator) {
    panelCulture.decimalSeparator = decimalSeparator;
    panelCulture.groupSeparator = groupSeparator;
}
