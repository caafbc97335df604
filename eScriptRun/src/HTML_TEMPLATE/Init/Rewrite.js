// Rewrite
