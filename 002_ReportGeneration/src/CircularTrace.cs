using PropertyChanged;

[module: DoNotNotify]
