var ov = "OV-APP-JS";
