// Stand-in for SharePoint's PickerTreeDialog.js: asks the person for a site and a list, then calls back
// with [id, site, list], or with null when the person cancels.
function LaunchPickerTreeDialog(title, text, filter, anchor, serverUrl, lastSelectedId) {
  var callback = arguments[arguments.length - 1];
  var site = prompt('Site (path relative to ' + serverUrl + ')', '');
  var list = site == null ? null : prompt('List in ' + site, '');
  callback(list == null ? null : [site + '/' + list, site, list]);
}
