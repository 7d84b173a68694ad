var ovMaster = "OV-MASTER-JS";
