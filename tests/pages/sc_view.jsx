const ScView = () => <p>Sc</p>;
