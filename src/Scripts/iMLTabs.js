// Client half of iMLTabs: keeps the row that holds the selected tab last and moves the selection on click.
function MultiLevelTab(divId, hfldId, tablePrefix, rowCss, lastRowCss, linkCss, selectedLinkCss) {
    this.DivId = divId;
    this.HfldId = hfldId;
    this.TablePrefix = tablePrefix;
    this.RowCss = rowCss;
    this.LastRowCss = lastRowCss;
    this.LinkCss = linkCss;
    this.SelectedLinkCss = selectedLinkCss;
}

// Swaps one class name for another in an element's class list, matching whole names only.
MultiLevelTab.prototype.SwapClass = function (element, from, to) {
    element.className = element.className.split(/\s+/).map(function (c) { return c === from ? to : c; }).join(' ');
};

// Moves the table (row of tabs) that holds the selected link to the end of the div, as the last row.
MultiLevelTab.prototype.ResetTabRow = function () {
    var div = document.getElementById(this.DivId);
    var selected = document.getElementById(document.getElementById(this.HfldId).value);
    var selectedRow = null;
    for (var i = 0, table; (table = document.getElementById(this.TablePrefix + i)) !== null; i++) {
        table.className = this.RowCss;
        if (selected && table.contains(selected)) selectedRow = table;
    }
    if (selectedRow) {
        div.appendChild(selectedRow);
        selectedRow.className = this.LastRowCss;
    }
};

// Called from a tab's onclick: marks the link selected, rearranges the rows and returns whether to navigate.
MultiLevelTab.prototype.SetSelectedTab = function (link) {
    var hfld = document.getElementById(this.HfldId);
    var old = document.getElementById(hfld.value);
    if (old && old !== link) this.SwapClass(old, this.SelectedLinkCss, this.LinkCss);
    this.SwapClass(link, this.LinkCss, this.SelectedLinkCss);
    hfld.value = link.id;
    this.ResetTabRow();
    return link.getAttribute('href') !== null;
};
