if (!String.prototype.trim) { String.prototype.trim = function () { return this.replace(/^\s+|\s+$/g, ''); }; }
if (!Array.prototype.indexOf) { Array.prototype.indexOf = function (v, s) { for (var i = s || 0; i < this.length; i++) { if (this[i] === v) { return i; } } return -1; }; }
if (!Array.isArray) { Array.isArray = function (a) { return Object.prototype.toString.call(a) === '[object Array]'; }; }
