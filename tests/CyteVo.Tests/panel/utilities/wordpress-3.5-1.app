WordPress package
